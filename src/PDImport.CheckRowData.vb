' Loads one invoice row into the class's m-prefixed fields and checks it. It returns an empty
' string when the row is usable, an error text from SStr when a required value is missing or the
' field count is wrong, and "IncorrectInvoice" when the file line is empty or a runtime error is
' trapped. The row comes either from mCurrentRow, read by column name, or from mFileRow, a
' semicolon-separated line whose values are found by position through the mFields name map;
' mUseADO chooses between them. Fields are reset first, and reading runs under On Error Resume
' Next, so an absent or unconvertible value keeps its reset default. Names fall back to codes,
' row-level values fall back to header values, and shared post-processing then fills dates, maps
' the price list, blanks "0" codes, defaults the currency and checks required fields in a fixed
' order.
Option Compare Text

Imports SAF = Mellaria.SAF
Imports Mellaria.SAF.SAFPluginNET

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.CompNET
Imports System.Runtime.InteropServices

Partial Public Class PDImport
    Implements ISAFImportExportNET

    'Pre. ops:  CheckRowData function should be used after reading each invoice row just to check(fill ActInv fields and check them).
    'Post-conds:  fills package variables with data from current INVOICE row. RField dictionary is filled with additional data from RField collection.
    '            It's used for reading additional fields from import file. ActInv propieties are filled for checking invoice lines read from file.
    '            Return value "IncorrectInvoice" says that imported invoice has some issue which not allow to
    '            save them into company, otherwise an error text or an empty string is returned.
    Private Function CheckRowData() As String
        ' mDataFields holds the split text line in file mode. mKey and mKey1 walk UCol and RCol in
        ' the data-row branch, and mKey and rFieldName walk them in the file branch.
        Dim mDataFields() As String
        Dim mKey As String, mKey1 As String
        Dim rFieldName As String

        ' The empty string is the success result; every later path that finds a problem overwrites
        ' it before leaving.
        CheckRowData = ""

        ' Each package field is cleared before reading, so a missing column or a read skipped by
        ' Resume Next leaves a blank or zero instead of the previous row's value.
        mPartner = "" : mPartnerName = ""
        mPayer = "" : mPayerName = ""
        mWorker = ""
        mProject = "" : mProjectName = ""

        ' FromOADate(0) is the OLE Automation base date, the same value as the date literal used
        ' below for invalid input; CLng(ToOADate) of it is 0, which the later checks read as "date
        ' not supplied".
        mDocDate = DateTime.FromOADate(0) : mDealDate = DateTime.FromOADate(0)
        mAccount = "" : mAccountName = ""
        mTax = "" : mTaxAmount = 0
        mDocNo = ""
        mTermPayment = "" : mPromptDate = DateTime.FromOADate(0) : mPenaltyPercent = 0
        mPriceList = "" : mPriceCut = 0
        mCurrency = "" : mRate = 0
        mDescription = ""
        mDepartment = "" : mDepartmentName = "" : mStore = ""
        mKontoReg1 = "" : mKontoReg2 = "" : mKontoReg3 = "" : mKontoReg4 = "" : mKontoReg5 = ""
        mKorrespReg1 = "" : mKorrespReg2 = "" : mKorrespReg3 = "" : mKorrespReg4 = "" : mKorrespReg5 = ""
        mRefNo = ""
        mIsApproximated = False ' Flag showing that correspondent will not be entered in such case.

        ' These row-level values are cleared like the header ones; several of them later fall back
        ' to the matching header field when left blank.
        mUnitPrice = 0 : mAmount = 0
        mArticle = "" : mArticleName = ""
        mRTax = "" : mRTaxAmount = 0
        mRAccount = "" : mRAccountName = ""
        mQuantity = 0
        mRDepartment = "" : mRDepartmentName = ""
        mRWorker = ""
        mRStore = ""
        mRProject = "" : mRProjectName = ""
        mRKontoReg1 = "" : mRKontoReg2 = "" : mRKontoReg3 = "" : mRKontoReg4 = "" : mRKontoReg5 = ""
        mRKorrespReg1 = "" : mRKorrespReg2 = "" : mRKorrespReg3 = "" : mRKorrespReg4 = "" : mRKorrespReg5 = ""
        mRRetailAmount = 0
        mRRetailTax = ""
        mRRetailTaxAmount = 0
        mRealKoht = "" : mRealKonto = ""
        mReatKoht = "" : mReatKonto = ""

        'Additional fields.
        mAddress1 = ""
        mAddress2 = ""
        mRegNo = ""
        mVatRegNo = ""
        mCountry = ""
        mCustGroup = ""
        mPayPeriod = ""
        mClntGroup = ""
        mRSelgitus = ""
        ' mSisKuup starts at the OA base date like the other dates, so it reads as unset until a
        ' valid date is found.
        mSisKuup = DateTime.FromOADate(0)
        mSTLLipp = ""
        mTellimLipp = ""
        mInRegionFlow = ""

        ' Outside the Resume Next regions a runtime error jumps to ErrLabel, which falls through
        ' to IncorrectInvoice, so an error in the shared post-processing makes the method return
        ' "IncorrectInvoice".
        On Error GoTo ErrLabel

        ' mUseADO picks the source: mCurrentRow, a data row read by column name, or mFileRow, a
        ' text line read by position through mFields.
        If mUseADO Then
            With mCurrentRow
                ' Under Resume Next a statement that throws is skipped and its target keeps the
                ' reset value; examples are reading a column the table lacks, or converting DBNull
                ' into a numeric field. Columns guarded by Columns.Contains are optional;
                ' unguarded ones depend on this skipping when absent.
                On Error Resume Next

                ' Yksus is read without a guard: if the column is missing, mPartner stays blank
                ' and the partner check at the end rejects the row.
                mPartner = FieldToText(.Item("Yksus"))
                If .Table.Columns.Contains("Yksusnimi") Then
                    mPartnerName = FieldToText(.Item("Yksusnimi"))
                End If
                ' The partner name defaults to the code here, before the payer block, because that
                ' block copies the already defaulted name.
                If mPartnerName = "" Then
                    mPartnerName = mPartner
                End If

                If .Table.Columns.Contains("Partner") Then
                    mPayer = FieldToText(.Item("Partner"))
                End If
                If .Table.Columns.Contains("PartNimi") Then
                    mPayerName = FieldToText(.Item("Partnimi"))
                End If

                If .Table.Columns.Contains("Address1") Then
                    mAddress1 = FieldToText(.Item("Address1"))
                End If
                If .Table.Columns.Contains("Address2") Then
                    mAddress2 = FieldToText(.Item("Address2"))
                End If
                If .Table.Columns.Contains("RegNo") Then
                    mRegNo = FieldToText(.Item("RegNo"))
                End If
                If .Table.Columns.Contains("VatRegNo") Then
                    mVatRegNo = FieldToText(.Item("VatRegNo"))
                End If
                If .Table.Columns.Contains("Country") Then
                    mCountry = FieldToText(.Item("Country"))
                End If
                If .Table.Columns.Contains("CustGroup") Then
                    mCustGroup = FieldToText(.Item("CustGroup"))
                End If
                If .Table.Columns.Contains("PayPeriod") Then
                    mPayPeriod = FieldToText(.Item("PayPeriod"))
                End If

                If .Table.Columns.Contains("ClntGroup") Then
                    mClntGroup = FieldToText(.Item("ClntGroup"))
                End If

                'Client flowregion flag field
                If .Table.Columns.Contains("InRegionFlow") Then
                    mInRegionFlow = FieldToText(.Item("InRegionFlow"))
                End If

                ' With no payer code, the payer takes both the partner's code and its name; e.g.
                ' Yksus "K1" with no Yksusnimi and no Partner gives payer "K1" named "K1".
                If mPayer = "" Then
                    mPayer = mPartner
                    mPayerName = mPartnerName
                Else
                    ' Beginning from this moment if PayerCode is defined, client will be searched by this code, or will be opened as new client.
                    If mPayerName = "" Then
                        mPayerName = mPayer
                    End If
                End If

                If .Table.Columns.Contains("Teostaja") Then
                    mWorker = FieldToText(.Item("Teostaja"))
                End If

                If .Table.Columns.Contains("Koht") Then
                    mDepartment = FieldToText(.Item("Koht"))
                End If
                If .Table.Columns.Contains("KohtNimi") Then
                    mDepartmentName = FieldToText(.Item("KohtNimi"))
                End If
                ' Department and project names default to their codes in the same way as the
                ' partner name.
                If mDepartmentName = "" Then
                    mDepartmentName = mDepartment
                End If
                If .Table.Columns.Contains("Ladu") Then
                    mStore = FieldToText(.Item("Ladu"))
                End If
                If .Table.Columns.Contains("Projekt") Then
                    mProject = FieldToText(.Item("Projekt"))
                End If
                If .Table.Columns.Contains("ProjNimi") Then
                    mProjectName = FieldToText(.Item("ProjNimi"))
                End If
                If mProjectName = "" Then
                    mProjectName = mProject
                End If

                ' The five header register values must be read before the row-level registers
                ' below, which fall back to them.
                If .Table.Columns.Contains("KontoR1") Then
                    mKontoReg1 = FieldToText(.Item("KontoR1"))
                End If
                If .Table.Columns.Contains("KontoR2") Then
                    mKontoReg2 = FieldToText(.Item("KontoR2"))
                End If
                If .Table.Columns.Contains("KontoR3") Then
                    mKontoReg3 = FieldToText(.Item("KontoR3"))
                End If
                If .Table.Columns.Contains("KontoR4") Then
                    mKontoReg4 = FieldToText(.Item("KontoR4"))
                End If
                If .Table.Columns.Contains("KontoR5") Then
                    mKontoReg5 = FieldToText(.Item("KontoR5"))
                End If
                If .Table.Columns.Contains("KorrespR1") Then
                    mKorrespReg1 = FieldToText(.Item("KorrespR1"))
                End If
                If .Table.Columns.Contains("KorrespR2") Then
                    mKorrespReg2 = FieldToText(.Item("KorrespR2"))
                End If
                If .Table.Columns.Contains("KorrespR3") Then
                    mKorrespReg3 = FieldToText(.Item("KorrespR3"))
                End If
                If .Table.Columns.Contains("KorrespR4") Then
                    mKorrespReg4 = FieldToText(.Item("KorrespR4"))
                End If
                If .Table.Columns.Contains("KorrespR5") Then
                    mKorrespReg5 = FieldToText(.Item("KorrespR5"))
                End If

                ' Viitenr, VormKuup, Konto, Maksulipp, Maksusumma and DokNr are read without a
                ' Contains guard; if a column is absent the read throws and Resume Next leaves the
                ' reset value.
                mRefNo = FieldToText(.Item("Viitenr"))

                ' IsDate guards the conversion: a value that is not a date, DBNull included, gives
                ' the base-date literal, which the post-processing treats as unset.
                mDocDate = If(IsDate(.Item("VormKuup")), CDate(.Item("VormKuup")), #12/30/1899#)
                mDealDate = If(IsDate(.Item("Kuupaev")), CDate(.Item("Kuupaev")), #12/30/1899#)

                mAccount = FieldToText(.Item("Konto"))
                If .Table.Columns.Contains("KontoNimi") Then
                    mAccountName = FieldToText(.Item("KontoNimi"))
                End If
                If mAccountName = "" Then
                    mAccountName = mAccount
                End If

                mTax = FieldToText(.Item("Maksulipp"))

                ' This is an implicit conversion; a DBNull or non-numeric value throws, and the
                ' amount stays 0.
                mTaxAmount = .Item("Maksusumma")

                mDocNo = FieldToText(.Item("DokNr"))
                If .Table.Columns.Contains("IsApprox") Then
                    ' This is an implicit Boolean conversion; a value that cannot convert throws
                    ' and leaves False.
                    mIsApproximated = .Item("IsApprox")
                End If

                mTermPayment = FieldToText(.Item("Makseting"))
                mPromptDate = If(IsDate(.Item("Makseaeg")), CDate(.Item("Makseaeg")), #12/30/1899#)
                ' Convert.ToString turns DBNull into an empty string, and TryParse sets the out
                ' field to 0 without raising an error when the text is empty or unparsable.
                ' Parsing follows the current culture.
                Double.TryParse(Convert.ToString(.Item("MaProtsent")), mPenaltyPercent)
                mPriceList = FieldToText(.Item("Hinnakiri"))
                Double.TryParse(Convert.ToString(.Item("Protsent")), mPriceCut)
                mCurrency = FieldToText(.Item("Valuuta"))
                Double.TryParse(Convert.ToString(.Item("Kurss")), mRate)
                mDescription = FieldToText(.Item("Vali"))
                If .Table.Columns.Contains("UnitPrice") Then
                    mUnitPrice = .Item("UnitPrice")
                End If
                mAmount = .Item("Summa")
                mArticle = FieldToText(.Item("Artikkel"))
                If .Table.Columns.Contains("ArtNimi") Then
                    mArticleName = FieldToText(.Item("ArtNimi"))
                End If
                ' Row-level codes fall back to the header code when the row leaves them blank, and
                ' their names then fall back to the resolved code. For example, an empty ArtKoht
                ' with Koht "D2" and no AKohtNimi gives mRDepartment "D2" and mRDepartmentName
                ' "D2".
                mRDepartment = FieldToText(.Item("ArtKoht"))
                If mRDepartment = "" Then
                    mRDepartment = mDepartment
                End If
                If .Table.Columns.Contains("AKohtNimi") Then
                    mRDepartmentName = FieldToText(.Item("AKohtNimi"))
                End If
                If mRDepartmentName = "" Then
                    mRDepartmentName = mRDepartment
                End If
                mRTax = FieldToText(.Item("RMaksulipp"))
                mRTaxAmount = .Item("RMaksuSum")
                mRAccount = FieldToText(.Item("ArtKonto"))
                mRAccountName = FieldToText(.Item("ArtKonNimi"))
                If mRAccountName = "" Then
                    mRAccountName = mRAccount
                End If
                ' A failed conversion leaves the quantity at 0, which counts toward the final
                ' check that rejects a row whose amount and quantity are both zero.
                mQuantity = .Item("Kogus")
                mRWorker = FieldToText(.Item("ATeostaja"))
                If mRWorker = "" Then
                    mRWorker = mWorker
                End If
                mRStore = FieldToText(.Item("ArtLadu"))
                If mRStore = "" Then
                    mRStore = mStore
                End If
                mRProject = FieldToText(.Item("ArtProjekt"))
                If mRProject = "" Then
                    mRProject = mProject
                End If
                If .Table.Columns.Contains("AProjNimi") Then
                    mRProjectName = FieldToText(.Item("AProjNimi"))
                End If
                If mRProjectName = "" Then
                    mRProjectName = mRProject
                End If

                ' Each of the five row account registers takes ArtKontoRn when it is non-blank and
                ' otherwise the header KontoRn read above; e.g. an empty ArtKontoR3 with KontoR3
                ' "R" gives mRKontoReg3 "R".
                mRKontoReg1 = FieldToText(.Item("ArtKontoR1"))
                If mRKontoReg1 = "" Then
                    mRKontoReg1 = mKontoReg1
                End If
                mRKontoReg2 = FieldToText(.Item("ArtKontoR2"))
                If mRKontoReg2 = "" Then
                    mRKontoReg2 = mKontoReg2
                End If
                mRKontoReg3 = FieldToText(.Item("ArtKontoR3"))
                If mRKontoReg3 = "" Then
                    mRKontoReg3 = mKontoReg3
                End If
                mRKontoReg4 = FieldToText(.Item("ArtKontoR4"))
                If mRKontoReg4 = "" Then
                    mRKontoReg4 = mKontoReg4
                End If
                mRKontoReg5 = FieldToText(.Item("ArtKontoR5"))
                If mRKontoReg5 = "" Then
                    mRKontoReg5 = mKontoReg5
                End If


                ' The five correspondent registers use the same fallback, from ArtKorreRn to
                ' KorrespRn.
                mRKorrespReg1 = FieldToText(.Item("ArtKorreR1"))
                If mRKorrespReg1 = "" Then
                    mRKorrespReg1 = mKorrespReg1
                End If
                mRKorrespReg2 = FieldToText(.Item("ArtKorreR2"))
                If mRKorrespReg2 = "" Then
                    mRKorrespReg2 = mKorrespReg2
                End If
                mRKorrespReg3 = FieldToText(.Item("ArtKorreR3"))
                If mRKorrespReg3 = "" Then
                    mRKorrespReg3 = mKorrespReg3
                End If
                mRKorrespReg4 = FieldToText(.Item("ArtKorreR4"))
                If mRKorrespReg4 = "" Then
                    mRKorrespReg4 = mKorrespReg4
                End If
                mRKorrespReg5 = FieldToText(.Item("ArtKorreR5"))
                If mRKorrespReg5 = "" Then
                    mRKorrespReg5 = mKorrespReg5
                End If

                ' Decimal.TryParse leaves 0 when VKSumma is empty, DBNull or unparsable.
                Decimal.TryParse(Convert.ToString(.Item("VKSumma")), mRRetailAmount)
                ' The retail tax flag is read only when bJae is set; otherwise it stays blank.
                If bJae Then
                    mRRetailTax = FieldToText(.Item("JMaksulipp"))
                End If
                If .Table.Columns.Contains("RealKoht") Then
                    mRealKoht = FieldToText(.Item("RealKoht"))
                End If
                If .Table.Columns.Contains("ReatKoht") Then
                    mReatKoht = FieldToText(.Item("ReatKoht"))
                End If
                If .Table.Columns.Contains("RealKonto") Then
                    mRealKonto = FieldToText(.Item("RealKonto"))
                End If
                If .Table.Columns.Contains("ReatKonto") Then
                    mReatKonto = FieldToText(.Item("ReatKonto"))
                End If

                If .Table.Columns.Contains("RSelgitus") Then
                    mRSelgitus = FieldToText(.Item("RSelgitus"))
                End If

                mSisKuup = If(IsDate(.Item("SisKuup")), CDate(.Item("SisKuup")), #12/30/1899#)
                mSTLLipp = FieldToText(.Item("STLLipp"))
                If .Table.Columns.Contains("TellimLipp") Then
                    mTellimLipp = FieldToText(.Item("TellimLipp"))
                End If

                ' Both dictionaries are new instances for every row and use case-insensitive keys,
                ' so no entry from the previous row remains.
                UFields = Nothing
                UFields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                RFields = Nothing
                RFields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                ' UFields gets one entry per name in UCol, holding the column value as text. A
                ' missing column or a repeated name makes Item or Add throw, and Resume Next skips
                ' that entry.
                If UCol.Count > 0 Then
                    For Each mKey In UCol
                        UFields.Add(mKey, CType(.Item(mKey), String))
                    Next
                End If
                If RCol.Count > 0 Then
                    For Each mKey1 In RCol
                        RFields.Add(mKey1, CType(.Item(mKey1), String))
                    Next
                End If

                ' The ErrLabel handler is restored before leaving the branch, so errors in the
                ' shared post-processing are trapped again.
                On Error GoTo ErrLabel
            End With
        Else
            ' An empty line is reported as an incorrect invoice with no further checks.
            If mFileRow = "" Then GoTo IncorrectInvoice
            ' As in the data-row branch, a failed conversion in this branch is skipped and leaves
            ' the reset value.
            On Error Resume Next

            ' Split cuts at every semicolon, so a line holding n values yields an array whose
            ' UBound is n - 1.
            mDataFields = Split(mFileRow, ";")


            ' The line must hold exactly one value per entry in mFields. For example, "A;B;C" has
            ' UBound 2, so 3 values; if mFields has 4 entries, the method returns the
            ' invalid-bounds text at once and skips all later checks.
            If UBound(mDataFields) + 1 <> mFields.Count Then
                CheckRowData = SStr(safStrings.str_ErrInvalidBounds)
                Exit Function
            End If

            ' Each value is taken only when its name is in mFields, and the mapped number indexes
            ' mDataFields.
            If mFields.ContainsKey("Yksus") Then
                mPartner = FieldToText(mDataFields(mFields.Item("Yksus")))
            End If
            If mFields.ContainsKey("Yksusnimi") Then
                mPartnerName = FieldToText(mDataFields(mFields.Item("Yksusnimi")))
            End If
            If mPartnerName = "" Then
                mPartnerName = mPartner
            End If

            If mFields.ContainsKey("Partner") Then
                mPayer = FieldToText(mDataFields(mFields.Item("Partner")))
            End If
            If mFields.ContainsKey("Partnimi") Then
                mPayerName = FieldToText(mDataFields(mFields.Item("Partnimi")))
            End If

            ' The payer defaulting is the same as in the data-row branch: no payer code means the
            ' payer copies the partner's code and name.
            If mPayer = "" Then
                mPayer = mPartner
                mPayerName = mPartnerName
            Else
                ' Beginning from this moment if PayerCode is defined, client will be searched by this code, or will be opened as new client.
                If mPayerName = "" Then
                    mPayerName = mPayer
                End If
            End If

            If mFields.ContainsKey("Teostaja") Then
                mWorker = FieldToText(mDataFields(mFields.Item("Teostaja")))
            End If

            If mFields.ContainsKey("Koht") Then
                mDepartment = FieldToText(mDataFields(mFields.Item("Koht")))
            End If
            If mFields.ContainsKey("KohtNimi") Then
                mDepartmentName = FieldToText(mDataFields(mFields.Item("KohtNimi")))
            End If
            If mDepartmentName = "" Then
                mDepartmentName = mDepartment
            End If
            If mFields.ContainsKey("Ladu") Then
                mStore = FieldToText(mDataFields(mFields.Item("Ladu")))
            End If
            If mFields.ContainsKey("Projekt") Then
                mProject = FieldToText(mDataFields(mFields.Item("Projekt")))
            End If
            If mFields.ContainsKey("ProjNimi") Then
                mProjectName = FieldToText(mDataFields(mFields.Item("ProjNimi")))
            End If
            If mProjectName = "" Then
                mProjectName = mProject
            End If

            If mFields.ContainsKey("KontoR1") Then
                mKontoReg1 = FieldToText(mDataFields(mFields.Item("KontoR1")))
            End If
            If mFields.ContainsKey("KontoR2") Then
                mKontoReg2 = FieldToText(mDataFields(mFields.Item("KontoR2")))
            End If
            If mFields.ContainsKey("KontoR3") Then
                mKontoReg3 = FieldToText(mDataFields(mFields.Item("KontoR3")))
            End If
            If mFields.ContainsKey("KontoR4") Then
                mKontoReg4 = FieldToText(mDataFields(mFields.Item("KontoR4")))
            End If
            If mFields.ContainsKey("KontoR5") Then
                mKontoReg5 = FieldToText(mDataFields(mFields.Item("KontoR5")))
            End If

            If mFields.ContainsKey("KorrespR1") Then
                mKorrespReg1 = FieldToText(mDataFields(mFields.Item("KorrespR1")))
            End If
            If mFields.ContainsKey("KorrespR2") Then
                mKorrespReg2 = FieldToText(mDataFields(mFields.Item("KorrespR2")))
            End If
            If mFields.ContainsKey("KorrespR3") Then
                mKorrespReg3 = FieldToText(mDataFields(mFields.Item("KorrespR3")))
            End If
            If mFields.ContainsKey("KorrespR4") Then
                mKorrespReg4 = FieldToText(mDataFields(mFields.Item("KorrespR4")))
            End If
            If mFields.ContainsKey("KorrespR5") Then
                mKorrespReg5 = FieldToText(mDataFields(mFields.Item("KorrespR5")))
            End If

            If mFields.ContainsKey("Viitenr") Then
                mRefNo = FieldToText(mDataFields(mFields.Item("Viitenr")))
            End If
            ' A date is read only if its name is mapped and IsDate accepts the text; otherwise the
            ' base-date literal marks it as unset.
            If mFields.ContainsKey("VormKuup") Then
                mDocDate = If(IsDate(mDataFields(mFields.Item("VormKuup"))), CDate(mDataFields(mFields.Item("VormKuup"))), #12/30/1899#)
            End If
            If mFields.ContainsKey("Kuupaev") Then
                mDealDate = If(IsDate(mDataFields(mFields.Item("Kuupaev"))), CDate(mDataFields(mFields.Item("Kuupaev"))), #12/30/1899#)
            End If
            If mFields.ContainsKey("Konto") Then
                mAccount = FieldToText(mDataFields(mFields.Item("Konto")))
            End If
            If mFields.ContainsKey("KontoNimi") Then
                mAccountName = FieldToText(mDataFields(mFields.Item("KontoNimi")))
            End If
            If mAccountName = "" Then
                mAccountName = mAccount
            End If

            If mFields.ContainsKey("Maksulipp") Then
                mTax = FieldToText(mDataFields(mFields.Item("Maksulipp")))
            End If
            If mFields.ContainsKey("Maksusumma") Then
                ' Every dot in the numeric text becomes a comma before the implicit conversion
                ' into the numeric field, and that conversion follows the current culture; e.g.
                ' "12.50" becomes "12,50". Text that fails to convert leaves the reset 0.
                mTaxAmount = Replace(mDataFields(mFields.Item("Maksusumma")), ".", ",")
            End If

            If mFields.ContainsKey("DokNr") Then
                mDocNo = FieldToText(mDataFields(mFields.Item("DokNr")))
            End If

            If mFields.ContainsKey("Makseting") Then
                mTermPayment = FieldToText(mDataFields(mFields.Item("Makseting")))
            End If
            If mFields.ContainsKey("Makseaeg") Then
                mPromptDate = If(IsDate(mDataFields(mFields.Item("Makseaeg"))), CDate(mDataFields(mFields.Item("Makseaeg"))), #12/30/1899#)
            End If
            If mFields.ContainsKey("MaProtsent") Then
                mPenaltyPercent = Replace(mDataFields(mFields.Item("MaProtsent")), ".", ",")
            End If
            If mFields.ContainsKey("Hinnakiri") Then
                mPriceList = FieldToText(mDataFields(mFields.Item("Hinnakiri")))
            End If
            If mFields.ContainsKey("Protsent") Then
                mPriceCut = Replace(mDataFields(mFields.Item("Protsent")), ".", ",")
            End If
            If mFields.ContainsKey("Valuuta") Then
                mCurrency = FieldToText(mDataFields(mFields.Item("Valuuta")))
            End If
            If mFields.ContainsKey("Kurss") Then
                mRate = Replace(mDataFields(mFields.Item("Kurss")), ".", ",")
            End If
            If mFields.ContainsKey("Vali") Then
                mDescription = FieldToText(mDataFields(mFields.Item("Vali")))
            End If
            If mFields.ContainsKey("IsApprox") Then
                ' This is an implicit Boolean conversion of the text, so values such as True,
                ' False or a number convert; other text throws and leaves False.
                mIsApproximated = mDataFields(mFields.Item("IsApprox"))
            End If
            If mFields.ContainsKey("InRegionFlow") Then
                mInRegionFlow = FieldToText(mDataFields(mFields.Item("InRegionFlow")))
            End If
            If mFields.ContainsKey("UnitPrice") Then
                mUnitPrice = Replace(mDataFields(mFields.Item("UnitPrice")), ".", ",")
            End If
            If mFields.ContainsKey("Summa") Then
                mAmount = Replace(mDataFields(mFields.Item("Summa")), ".", ",")
            End If
            If mFields.ContainsKey("Artikkel") Then
                mArticle = FieldToText(mDataFields(mFields.Item("Artikkel")))
            End If
            If mFields.ContainsKey("ArtNimi") Then
                mArticleName = FieldToText(mDataFields(mFields.Item("ArtNimi")))
            End If
            If mFields.ContainsKey("ArtKoht") Then
                mRDepartment = FieldToText(mDataFields(mFields.Item("ArtKoht")))
            End If
            If mRDepartment = "" Then
                mRDepartment = mDepartment
            End If
            If mFields.ContainsKey("AKohtNimi") Then
                mRDepartmentName = FieldToText(mDataFields(mFields.Item("AKohtNimi")))
            End If
            If mRDepartmentName = "" Then
                mRDepartmentName = mRDepartment
            End If

            If mFields.ContainsKey("RMaksuLipp") Then
                mRTax = FieldToText(mDataFields(mFields.Item("RMaksulipp")))
            End If
            If mFields.ContainsKey("RMaksuSum") Then
                mRTaxAmount = Replace(mDataFields(mFields.Item("RMaksuSum")), ".", ",")
            End If
            If mFields.ContainsKey("ArtKonto") Then
                mRAccount = FieldToText(mDataFields(mFields.Item("ArtKonto")))
            End If
            If mFields.ContainsKey("ArtKonNimi") Then
                mRAccountName = FieldToText(mDataFields(mFields.Item("ArtKonNimi")))
            End If
            If mRAccountName = "" Then
                mRAccountName = mRAccount
            End If

            If mFields.ContainsKey("Kogus") Then
                mQuantity = Replace(mDataFields(mFields.Item("Kogus")), ".", ",")
            End If
            If mFields.ContainsKey("ATeostaja") Then
                mRWorker = FieldToText(mDataFields(mFields.Item("ATeostaja")))
            End If
            If mRWorker = "" Then
                mRWorker = mWorker
            End If
            If mFields.ContainsKey("ArtLadu") Then
                mRStore = FieldToText(mDataFields(mFields.Item("ArtLadu")))
            End If
            If mRStore = "" Then
                mRStore = mStore
            End If

            If mFields.ContainsKey("ArtProjekt") Then
                mRProject = FieldToText(mDataFields(mFields.Item("ArtProjekt")))
            End If
            If mRProject = "" Then
                mRProject = mProject
            End If
            If mFields.ContainsKey("AProjNimi") Then
                mRProjectName = FieldToText(mDataFields(mFields.Item("AProjNimi")))
            End If
            If mRProjectName = "" Then
                mRProjectName = mRProject
            End If

            ' The register fallback is the same as in the data-row branch: ArtKontoRn when
            ' non-blank, else the header KontoRn.
            If mFields.ContainsKey("ArtKontoR1") Then
                mRKontoReg1 = FieldToText(mDataFields(mFields.Item("ArtKontoR1")))
            End If
            If mRKontoReg1 = "" Then
                mRKontoReg1 = mKontoReg1
            End If
            If mFields.ContainsKey("ArtKontoR2") Then
                mRKontoReg2 = FieldToText(mDataFields(mFields.Item("ArtKontoR2")))
            End If
            If mRKontoReg2 = "" Then
                mRKontoReg2 = mKontoReg2
            End If
            If mFields.ContainsKey("ArtKontoR3") Then
                mRKontoReg3 = FieldToText(mDataFields(mFields.Item("ArtKontoR3")))
            End If
            If mRKontoReg3 = "" Then
                mRKontoReg3 = mKontoReg3
            End If
            If mFields.ContainsKey("ArtKontoR4") Then
                mRKontoReg4 = FieldToText(mDataFields(mFields.Item("ArtKontoR4")))
            End If
            If mRKontoReg4 = "" Then
                mRKontoReg4 = mKontoReg4
            End If
            If mFields.ContainsKey("ArtKontoR5") Then
                mRKontoReg5 = FieldToText(mDataFields(mFields.Item("ArtKontoR5")))
            End If
            If mRKontoReg5 = "" Then
                mRKontoReg5 = mKontoReg5
            End If

            If mFields.ContainsKey("ArtKorreR1") Then
                mRKorrespReg1 = FieldToText(mDataFields(mFields.Item("ArtKorreR1")))
            End If
            If mRKorrespReg1 = "" Then
                mRKorrespReg1 = mKorrespReg1
            End If
            If mFields.ContainsKey("ArtKorreR2") Then
                mRKorrespReg2 = FieldToText(mDataFields(mFields.Item("ArtKorreR2")))
            End If
            If mRKorrespReg2 = "" Then
                mRKorrespReg2 = mKorrespReg2
            End If
            If mFields.ContainsKey("ArtKorreR3") Then
                mRKorrespReg3 = FieldToText(mDataFields(mFields.Item("ArtKorreR3")))
            End If
            If mRKorrespReg3 = "" Then
                mRKorrespReg3 = mKorrespReg3
            End If
            If mFields.ContainsKey("ArtKorreR4") Then
                mRKorrespReg4 = FieldToText(mDataFields(mFields.Item("ArtKorreR4")))
            End If
            If mRKorrespReg4 = "" Then
                mRKorrespReg4 = mKorrespReg4
            End If
            If mFields.ContainsKey("ArtKorreR5") Then
                mRKorrespReg5 = FieldToText(mDataFields(mFields.Item("ArtKorreR5")))
            End If
            If mRKorrespReg5 = "" Then
                mRKorrespReg5 = mKorrespReg5
            End If

            ' VKSumma uses the same dot-to-comma conversion as the other amounts.
            If mFields.ContainsKey("VKSumma") Then
                mRRetailAmount = Replace(mDataFields(mFields.Item("VKSumma")), ".", ",")
            End If

            ' As in the data-row branch, the retail tax flag is read only when bJae is set.
            If bJae Then
                If mFields.ContainsKey("JMaksuLipp") Then
                    mRRetailTax = FieldToText(mDataFields(mFields.Item("JMaksulipp")))
                End If
            End If

            If mFields.ContainsKey("RealKoht") Then
                mRealKoht = FieldToText(mDataFields(mFields.Item("RealKoht")))
            End If
            If mFields.ContainsKey("ReatKoht") Then
                mReatKoht = FieldToText(mDataFields(mFields.Item("ReatKoht")))
            End If
            If mFields.ContainsKey("RealKonto") Then
                mRealKonto = FieldToText(mDataFields(mFields.Item("RealKonto")))
            End If
            If mFields.ContainsKey("ReatKonto") Then
                mReatKonto = FieldToText(mDataFields(mFields.Item("ReatKonto")))
            End If
            If mFields.ContainsKey("SisKuup") Then
                mSisKuup = If(IsDate(mDataFields(mFields.Item("SisKuup"))), CDate(mDataFields(mFields.Item("SisKuup"))), #12/30/1899#)
            End If
            If mFields.ContainsKey("STLLipp") Then
                mSTLLipp = FieldToText(mDataFields(mFields.Item("STLLipp")))
            End If
            If mFields.ContainsKey("TellimLipp") Then
                mTellimLipp = FieldToText(mDataFields(mFields.Item("TellimLipp")))
            End If
            If mFields.ContainsKey("RSelgitus") Then
                mRSelgitus = FieldToText(mDataFields(mFields.Item("RSelgitus")))
            End If

            ' UFields and RFields are rebuilt for each row as in the data-row branch. Each name in
            ' UCol and RCol is looked up in mFields; if that lookup or Add throws, Resume Next
            ' drops the entry.
            UFields = Nothing
            UFields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If UCol.Count > 0 Then
                For Each mKey In UCol
                    UFields.Add(mKey, mDataFields(mFields.Item(mKey)))
                Next
            End If
            RFields = Nothing
            RFields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If RCol.Count > 0 Then
                For Each rFieldName In RCol
                    RFields.Add(rFieldName, mDataFields(mFields.Item(rFieldName)))
                Next
            End If
            ' This brings back the ErrLabel handler for the shared post-processing that follows.
            On Error GoTo ErrLabel
        End If
        ' When only one of the two dates was supplied, it fills the other; e.g. VormKuup given and
        ' Kuupaev missing makes the deal date equal the document date. When both are unset they
        ' stay unset, and the document-date check below fails.
        If CLng(mDealDate.ToOADate) = 0 Then
            mDealDate = mDocDate
        ElseIf CLng(mDocDate.ToOADate) = 0 Then
            mDocDate = mDealDate
        End If

        ' Under Option Compare Text these comparisons ignore case. "Hinnakiri" or "Hinnakirjast"
        ' becomes "Hind1", "Laohinnast" or "Tagastamine" becomes empty, and any other non-empty
        ' value v becomes "Hind_" + v, so "2" gives "Hind_2".
        If mPriceList = "Hinnakiri" Or mPriceList = "Hinnakirjast" Then
            mPriceList = "Hind1"
        ElseIf mPriceList = "Laohinnast" Or mPriceList = "Tagastamine" Then
            mPriceList = ""
        ElseIf mPriceList <> "" Then
            mPriceList = "Hind_" + mPriceList
        End If
        ' A "0" in these account codes counts as no account and is stored as blank.
        If mRealKonto = "0" Then
            mRealKonto = ""
        End If

        If mReatKonto = "0" Then
            mReatKonto = ""
        End If
        If mRAccount = "0" Then
            mRAccount = ""
        End If

        ' A blank currency gets the base currency at the document date. This runs after the date
        ' fallback, so it uses the final document date; an error here is trapped by ErrLabel.
        If mCurrency = "" Then
            mCurrency = SAFServFunctions.BaseCurrencyCode(mSAFConnect, mDocDate)
        End If

        ' A payment term of "0" is stored as blank.
        If mTermPayment = "0" Then
            mTermPayment = ""
        End If

        ' The checks run in this order and only the first failure is returned; e.g. a row lacking
        ' both document number and partner code reports only the document number. Because the date
        ' fallback ran first, this check fails only when both dates were unset.
        If CLng(mDocDate.ToOADate) = 0 Then                ' If document date is not imported then import process will be terminated.
            CheckRowData = SStr(safStrings.str_ErrDocDate)

        ElseIf mDocNo = "" Then                     ' If document number is empty then import process will be terminated.
            CheckRowData = SStr(safStrings.str_ErrDocNoEmpty)

        ElseIf mPartner = "" Then                       '  If partner code is empty then import process will be terminated 
            CheckRowData = SStr(safStrings.str_ErrPartnerCode)

        ElseIf mArticle = "" Then
            CheckRowData = SStr(safStrings.str_ErrArticleCode)             ' If article code is empty then erroneous situation.

        ElseIf mAmount = 0 And mQuantity = 0 Then
            CheckRowData = SStr(safStrings.str_ErrQuantityAmountIsEmpty)
        End If

        ' Success or a validation text leaves here; only the jumps to ErrLabel or IncorrectInvoice
        ' reach the lines below.
        Exit Function
' ErrLabel has no code of its own and falls through, so a trapped runtime error returns the same
' "IncorrectInvoice" result as an empty file line.
ErrLabel:

IncorrectInvoice:
        CheckRowData = "IncorrectInvoice"
    End Function

End Class
