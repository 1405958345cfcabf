' Imports one flat input row into an invoice document named by mDocName, with an optional
' BDBookingO booking, and is called once per row with the header values in the m* fields and the
' line values in the mR* fields. A row whose header string differs from mLastDocStr first finishes
' the previous invoice, then resolves or creates the customer, payer and register IDs, checks for
' a duplicate invoice, lets the user choose an action, and writes the header and booking through
' the platform's record objects. Unless the row is skipped, it then resolves its own line
' registers and is written with direct INSERT ... SELECT statements. With bFirstScan set, the same
' path only validates, collecting messages in mLogCol, and returns "FirstScanOK!" before any
' invoice is written. Register IDs are cached across calls in the g*IDColl dictionaries, and
' mInvoice, mBDBookingO, bSkipAll, bSkipInvoice, bErrorOccured and eAction carry state from one
' call to the next.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType
Imports Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum
Imports Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle
Imports Mellaria.SAF.SAFTypeLibNET.LogActionEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class PDImport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Returns "OK!" when a row was written and "FirstScanOK!" after a validation-only pass. It
    ''' returns the skipped text when the invoice is skipped and "Canceled" when the user closes the
    ''' duplicate prompt. Any other value is an error message. On the validation pass, problems go
    ''' to mLogCol rather than into the return value, so the caller can show them all at once.
    ''' </summary>
    Private Function SaveRecord() As String
        Dim bExec As Boolean
        Dim UField As String
        Dim DuplicatesWhere As String
        Dim RFieldsList As String
        Dim InputParams As ISAFParams
        Dim sCodeSuffix As String
        Dim bRet As Boolean
        Dim RFieldsValues As String
        Dim UFieldsStr As String
        ' These IDs are locals, so each call starts with them at zero. A zero ID means the code
        ' was empty or not yet resolved. Later it becomes NULL in the row SQL, or is written as
        ' zero into header fields.
        Dim lAccountID, lArticleID, lCurrencyID, lDepartmentID As Integer
        Dim lKontoReg1ID, lKontoReg2ID, lKontoReg3ID, lKontoReg4ID, lKontoReg5ID As Integer
        Dim lKorrespReg1ID, lKorrespReg2ID, lKorrespReg3ID, lKorrespReg4ID, lKorrespReg5ID As Integer
        Dim lBankAccID As Integer
        Dim dBaseQuantity As Double
        Dim lUnitID As Integer
        Dim RSELFieldsList, RSELFieldsValues As String
        Dim tObj, tmpObj As ISAFObject
        Dim lRegID As Integer
        Dim ActionParams As ISAFParams
        Dim sCompanyAddr, sCompanyName, sPayerAddr, sPayerName As String
        Dim lCompanyID, lPayerID, lPriceListID, lProjectID As Integer
        Dim lRealKohtID, lRealKontoID, lReatKohtID, lReatKontoID As Integer
        Dim lRetailTaxID, lStoreID, lTaxID, lTermPaymentID, lWorkerID As Integer
        Dim SQL As String
        Dim stDouble As Double

        ' The strings start empty so that the concatenations below and the comparison against
        ' mLastDocStr never see Nothing. SaveRecord starting empty is how CleanUp tells an
        ' unexplained failure from one that already set a message.
        sCompanyName = ""
        sCompanyAddr = ""
        sPayerName = ""
        sPayerAddr = ""
        RSELFieldsList = ""
        RSELFieldsValues = ""
        sCodeSuffix = ""
        RFieldsValues = ""
        RFieldsList = ""
        DuplicatesWhere = ""
        SaveRecord = ""
        UFieldsStr = ""

        ' The header user-field values join the invoice identity string in dictionary order with
        ' no separator. For example, values "A" and "B" give "AB", so a change in any header user
        ' field starts a new invoice.
        If UFields.Count > 0 Then
            For Each UField In UFields.Values
                UFieldsStr = UFieldsStr & UField
            Next UField
        End If

        ' A new invoice header starts whenever this string differs from the one saved below.
        ' Rows with an equal string are written under the current invoice. Option Compare Text
        ' makes the comparison ignore case, so header values that differ only in case continue
        ' the same invoice. The field list here and the one below must match in content and
        ' order, or every row would look like a new header.
        If mLastDocStr <> mPartner & mPartnerName & mDocDate & mSisKuup & mDealDate & mAccount & mAccountName & mTax & mTaxAmount & _
                          mDocNo & mTermPayment & mCurrency & mRate & mSTLLipp & mPayer & mPayerName & mStore & mDepartment & _
                          mDepartmentName & mProject & mProjectName & mWorker & mKontoReg1 & mKontoReg2 & mKontoReg3 & mKontoReg4 & _
                          mKontoReg5 & mKorrespReg1 & mKorrespReg2 & mKorrespReg3 & mKorrespReg4 & mKorrespReg5 & mRefNo & UFieldsStr Then

            ' A new header clears a Skip decision made for the previous invoice. The new invoice
            ' is then judged on its own, through the duplicate check further down.
            bSkipAll = False
            ' The validation pass never creates an invoice or booking, so there is nothing to
            ' finish. Only on the writing pass is the invoice from the previous rows completed
            ' here.
            If Not bFirstScan Then
                If mLastDocStr <> "" Then
                    If Not mInvoice Is Nothing Then
                        If Not mBDBookingO Is Nothing Then
                            ' The link is made only when both objects are positioned on a record.
                            ' This block runs before the AfterUpdate block below because that
                            ' block clears mInvoice. With the order reversed, the link would never
                            ' be written.
                            If Not mBDBookingO.EOF AndAlso Not mBDBookingO.BOF AndAlso Not (mInvoice.EOF Or mInvoice.BOF) Then
                                ' The impossible filter "1=0" opens an empty editable set. It is
                                ' used only to add one GDocRel record and never to read existing
                                ' rows.
                                mGDocRel = mSAFServer.InitObject("GDocRel", "", "1=0", "", eSAFEditRecordSet)
                                With mGDocRel
                                    .AddNew()
                                    .Field("PrevDocName") = "SDInvoice"
                                    .Field("NextDocName") = "BDBookingO"
                                    ' The invoice is stored as the previous document and the
                                    ' booking as the next one. The recreate path further down
                                    ' relies on this direction: it finds old bookings by idprevdoc
                                    ' and nextdocname.
                                    .Field("IDPrevDoc") = mInvoice.Field("ID")
                                    .Field("IDNextDoc") = mBDBookingO.Field("ID")
                                    .Update()
                                End With
                                mGDocRel = Nothing
                            End If
                        End If
                    End If
                End If

                If mLastDocStr <> "" Then
                    If Not mInvoice Is Nothing Then
                        ' bSkipInvoice is set when the user chose to recreate only the booking.
                        ' The existing invoice then keeps its state and gets neither AfterUpdate
                        ' nor deletion.
                        If Not bSkipInvoice Then
                            If Not mInvoice.EOF AndAlso Not mInvoice.BOF Then
                                ' bErrorOccured is set by a failed header, booking or row insert.
                                ' When it is set, the finished invoice is not kept: the invoice
                                ' record and its booking are deleted instead of being passed to
                                ' AfterUpdate.
                                If Not bErrorOccured Then
                                    ActionParams = mSAFConnect.Parent.newISAFParams()
                                    ' The document's own AfterUpdate action gets the new record's
                                    ' ID. It runs only now, after all rows of this invoice have
                                    ' been inserted by direct SQL in earlier calls.
                                    ParamsValue(ActionParams, "ID", "1") = mInvoice.Field("ID")
                                    mInvoice.Execute("AfterUpdate", ActionParams, 0)
                                    ActionParams = Nothing
                                    mInvoice = Nothing
                                Else
                                    ' The flag is cleared before the delete, so the failure of one
                                    ' invoice does not mark the next one.
                                    bErrorOccured = False
                                    mInvoice.Delete()
                                    ' delete related BDBookingO
                                    If Not mBDBookingO Is Nothing Then
                                        ' From here to the end of the method, a runtime error no
                                        ' longer stops execution and the next statement runs
                                        ' instead. A failed delete of the booking therefore does
                                        ' not abort the import.
                                        On Error Resume Next
                                        mBDBookingO.Delete()
                                    End If
                                    ActionParams = Nothing
                                    mInvoice = Nothing
                                    mBDBookingO = Nothing
                                End If
                            End If
                        End If
                    End If
                End If

                ' When the invoice failed, mBDBookingO was set to Nothing above, so this
                ' AfterUpdate runs only for a booking whose invoice was kept or skipped through
                ' bSkipInvoice.
                If mLastDocStr <> "" Then
                    If Not mBDBookingO Is Nothing Then
                        If Not (mBDBookingO.EOF Or mBDBookingO.BOF) Then
                            ActionParams = mSAFConnect.Parent.newISAFParams()
                            ParamsValue(ActionParams, "ID", "1") = mBDBookingO.Field("ID")
                            mBDBookingO.Execute("AfterUpdate", ActionParams, 0)
                            ActionParams = Nothing
                            mBDBookingO = Nothing
                        End If
                    End If
                End If
            End If
            ' Reset here so a recreate choice made for the previous invoice does not stop rows of
            ' the new one from being written.
            bSkipInvoice = False

            '<UPDATE
            mPartnerID = 0
            '>UPDATE

            If gCurIDColl.ContainsKey(mCurrency) Then
                ' The caches map raw import codes to IDs and are filled by earlier calls. On a
                ' miss, the local ID stays 0 and the matching GetRegisterID block further down
                ' resolves the code and adds it. For example, the first row with tax "T1" queries
                ' the register, and later rows with "T1" read the cache.
                lCurrencyID = gCurIDColl(mCurrency)
            End If
            ' Empty header codes are not looked up. Their IDs stay 0, and the resolve blocks below
            ' also skip them because they test the code for "" as well.
            If mTax <> "" Then
                If gTaxIDColl.ContainsKey(mTax) Then
                    lTaxID = gTaxIDColl(mTax)
                End If
            End If
            If mAccount <> "" Then
                If gAccountIDColl.ContainsKey(mAccount) Then
                    lAccountID = gAccountIDColl(mAccount)
                End If
            End If
            If mTermPayment <> "" Then
                If gTermPIDColl.ContainsKey(mTermPayment) Then
                    lTermPaymentID = gTermPIDColl(mTermPayment)
                End If
            End If
            If mPriceList <> "" Then
                If gPriceListIDColl.ContainsKey(mPriceList) Then
                    lPriceListID = gPriceListIDColl(mPriceList)
                End If
            End If
            If mStore <> "" Then
                If gStoreIDColl.ContainsKey(mStore) Then
                    lStoreID = gStoreIDColl(mStore)
                End If
            End If
            If mProject <> "" Then
                If gProjectIDColl.ContainsKey(mProject) Then
                    lProjectID = gProjectIDColl(mProject)
                End If
            End If
            If mDepartment <> "" Then
                If gDepartmentIDColl.ContainsKey(mDepartment) Then
                    lDepartmentID = gDepartmentIDColl(mDepartment)
                End If
            End If
            If mWorker <> "" Then
                If gWorkerIDColl.ContainsKey(mWorker) Then
                    lWorkerID = gWorkerIDColl(mWorker)
                End If
            End If
            ' KontoReg1 to 5 map to registers GARegister1 to 5, and KorrespReg1 to 5 map to
            ' GBRegister1 to 5. Each has its own cache, because the same code can stand for
            ' different records in different registers.
            If mKontoReg1 <> "" Then
                If gKontoReg1IDColl.ContainsKey(mKontoReg1) Then
                    lKontoReg1ID = gKontoReg1IDColl(mKontoReg1)
                End If
            End If
            If mKontoReg2 <> "" Then
                If gKontoReg2IDColl.ContainsKey(mKontoReg2) Then
                    lKontoReg2ID = gKontoReg2IDColl(mKontoReg2)
                End If
            End If
            If mKontoReg3 <> "" Then
                If gKontoReg3IDColl.ContainsKey(mKontoReg3) Then
                    lKontoReg3ID = gKontoReg3IDColl(mKontoReg3)
                End If
            End If
            If mKontoReg4 <> "" Then
                If gKontoReg4IDColl.ContainsKey(mKontoReg4) Then
                    lKontoReg4ID = gKontoReg4IDColl(mKontoReg4)
                End If
            End If
            If mKontoReg5 <> "" Then
                If gKontoReg5IDColl.ContainsKey(mKontoReg5) Then
                    lKontoReg5ID = gKontoReg5IDColl(mKontoReg5)
                End If
            End If
            If mKorrespReg1 <> "" Then
                If gKorrespReg1IDColl.ContainsKey(mKorrespReg1) Then
                    lKorrespReg1ID = gKorrespReg1IDColl(mKorrespReg1)
                End If
            End If
            If mKorrespReg2 <> "" Then
                If gKorrespReg2IDColl.ContainsKey(mKorrespReg2) Then
                    lKorrespReg2ID = gKorrespReg2IDColl(mKorrespReg2)
                End If
            End If
            If mKorrespReg3 <> "" Then
                If gKorrespReg3IDColl.ContainsKey(mKorrespReg3) Then
                    lKorrespReg3ID = gKorrespReg3IDColl(mKorrespReg3)
                End If
            End If
            If mKorrespReg4 <> "" Then
                If gKorrespReg4IDColl.ContainsKey(mKorrespReg4) Then
                    lKorrespReg4ID = gKorrespReg4IDColl(mKorrespReg4)
                End If
            End If
            If mKorrespReg5 <> "" Then
                If gKorrespReg5IDColl.ContainsKey(mKorrespReg5) Then
                    lKorrespReg5ID = gKorrespReg5IDColl(mKorrespReg5)
                End If
            End If

            ' Errors are resumed from here on. A failing lookup or conversion leaves its target
            ' unchanged and lets the row continue, so many checks below compare IDs with 0 instead
            ' of relying on exceptions.
            On Error Resume Next

            ' On the validation pass, each header user field is checked once per header against
            ' the target document's columns. A missing column or unknown register code is only
            ' logged.
            If bFirstScan Then
                ' Find the Sheet Objects
                tObj = mSAFConnect.Parent.InitObject(mDocName, "", "1=0", "", eSAFEditRecordSet)

                ' Only keys starting with "I_" or "U_" are handled; other keys are ignored. An
                ' "I_" column links to a register through its "Link_" field, and a "U_" column
                ' holds a plain value.
                For Each UField In UFields.Keys
                    ' Check if Header is Field
                    If Left(UField, 2) = "I_" Then
                        ' Check if Field exists in Table
                        If Not tObj.Fields.Exists(UField) Then
                            mStr = SStr(safStrings.str_FieldMissing, UField)
                            mLogCol.Add(mStr)

                            ' Check if is Register
                        Else
                            With tObj.Fields("Link_" & UField)
                                ' The linked register is found by matching the value against its
                                ' Code column. The ID is discarded here because this pass only
                                ' proves that the value resolves.
                                lRegID = GetRegisterID(.LinkObject, UFields(UField), "Code", True, "")

                                If lRegID = 0 Then
                                    If bFirstScan Then
                                        mStr = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & UFields(UField)
                                        mLogCol.Add(mStr)
                                    Else
                                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & UFields(UField)
                                        GoTo CleanUp
                                    End If
                                Else
                                    lRegID = 0
                                End If
                            End With
                        End If

                        ' Check if is User
                    ElseIf Left(UField, 2) = "U_" Then
                        ' Check if Field exists in Table
                        If Not tObj.Fields.Exists(UField) Then
                            mStr = SStr(safStrings.str_FieldMissing, UField)
                            mLogCol.Add(mStr)
                        End If
                    End If
                Next
                tObj = Nothing
            End If

            ' Unlike the other header codes, currency has no empty-string guard, so an empty
            ' currency code is also looked up. A failure there is reported like any other missing
            ' register.
            If lCurrencyID = 0 Then
                lCurrencyID = GetRegisterID("GRCurrency", mCurrency, "", True, "")
                If lCurrencyID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRCurrency", eSAFLanguage8, eSAFLanguage5) & ": " & mCurrency
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRCurrency", eSAFLanguage8, eSAFLanguage5) & ": " & mCurrency
                        GoTo CleanUp
                    End If
                Else
                    ' The cache is filled only after a successful lookup. A code that failed on
                    ' the validation pass is therefore looked up again on the writing pass.
                    gCurIDColl.Add(mCurrency, lCurrencyID)
                End If
            End If

            ' Find the partner by export code, code or DX code
            tObj = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE ExportCode='" & Replace(mPartner, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
            ' The customer is matched on ExportCode first, then Code, then DXCode. The first query
            ' that returns a row decides which branch runs. Apostrophes in the code are doubled to
            ' keep the SQL literal intact.
            If tObj.EOF Then
                tObj = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE Code='" & Replace(mPartner, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
                If tObj.EOF Then
                    tObj = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE DXCode='" & Replace(mPartner, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
                    If tObj.EOF Then
                    Else
                        ' A match found only by DXCode goes to the claim-or-duplicate logic at
                        ' UpdateCompanyDX.
                        GoTo UpdateCompanyDX
                    End If
                Else
                    GoTo UpdateCompanyCode
                End If
' This label is reached by falling through when none of the three lookups matched. It is also
' reached by GoTo from the update branches, with sCodeSuffix set, when the matched company already
' carries another export code. Companies are created here on the validation pass too.
InsertCompany:
                ' Partner does not exist, insert it
                tObj = mSAFConnect.Parent.InitObject("GRCompany", "", "0=1", "", eSAFEditRecordSet)
                With tObj
                    .AddNew()
                    ' The suffix keeps the new Code unique when a company with the plain code
                    ' already exists. ExportCode stays the bare import code, so the next lookup by
                    ' ExportCode finds this new record first.
                    .Field("code") = mPartner & sCodeSuffix
                    .Field("ExportCode") = mPartner
                    .Field("Name") = mPartnerName
                    ' The two address parts are joined with one space only when the second part is
                    ' present. For example, "Main St 1" and "Flat 2" give "Main St 1 Flat 2",
                    ' while an empty second part gives just "Main St 1".
                    .Field("LocationAddr") = mAddress1 & If(mAddress2 <> "", " " & mAddress2, "")
                    .Field("Regno") = mRegNo
                    .Field("TaxOfficeCode") = mVatRegNo
                    .Field("Country") = mCountry

                    ' The four default accounts come from the current user's grcompany options,
                    ' with 0 passed as the fallback.
                    .Field("iddebtaccount") = mSAFConnect.GetUserOption(mSAFConnect.UserID, "grcompany", "debtaccount", 0, False)
                    .Field("idsadvanceaccount") = mSAFConnect.GetUserOption(mSAFConnect.UserID, "grcompany", "sadvanceaccount", 0, False)
                    .Field("idpurchaseaccount") = mSAFConnect.GetUserOption(mSAFConnect.UserID, "grcompany", "purchaseaccount", 0, False)
                    .Field("idpadvanceaccount") = mSAFConnect.GetUserOption(mSAFConnect.UserID, "grcompany", "padvanceaccount", 0, False)
                    ' If the pay period is a number, find the corresponding payment term
                    tmpObj = Nothing
                    stDouble = 0.0
                    ' A payment term is attached only when the pay period parses as a number. The
                    ' parse also gates the raw value before it is concatenated into the SQL. For
                    ' example, "14" selects a term whose row has prompttime 14, and when several
                    ' match, the first returned row is used.
                    If Double.TryParse(mPayPeriod, stDouble) Then
                        tmpObj = mSAFServer.InitObject("select idgrtermpayment  from grtermpaymentrow where prompttime=" & mPayPeriod, "", "", "", eSAFEditRecordSet)
                        If Not tmpObj.EOF Then
                            .Field("idgrtermpayment") = tmpObj.Field("idgrtermpayment")
                        End If
                    End If

                    .Update()
                    ' IsValid after Update tells whether the platform accepted the record. On
                    ' failure, the validation pass logs and continues, while the writing pass
                    ' returns the error.
                    If .IsValid Then
                        mStr = SStr(safStrings.str_Added) & " " & mSAFConnect.Parent.Translate("GRCompany", eSAFLanguage8, eSAFLanguage5) & ": " & mPartner & sCodeSuffix
                        mLogCol.Add(mStr)

                        lCompanyID = CInt(.Field("ID"))
                        ' A new customer has no stored address yet, so sCompanyAddr stays empty
                        ' and the invoice header gets only the name.
                        sCompanyName = mPartnerName

                        If mCustGroup <> "" Then
                            tmpObj = mSAFServer.InitObject("select id from grcompanycat where code='" & Replace(mCustGroup, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
                            If Not tmpObj.EOF Then
                                ' The category link is added with a plain INSERT ... SELECT, using
                                ' the category ID found by code and the new company's ID.
                                mSAFConnect.ExecuteSQL("insert into grcompanycatrel(idgrcompanycat,idgrcompany) select " & tmpObj.Field("id") & "," & lCompanyID, eSAFSQLExecute)
                            End If
                        End If
                    Else
                        ' On failure, lCompanyID stays 0 and execution jumps to CompanyDone,
                        ' skipping ReadCompany, which would read the cleared object.
                        tObj = Nothing
                        If bFirstScan Then
                            mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", eSAFLanguage8, eSAFLanguage5) & ": " & mPartner & sCodeSuffix
                            mLogCol.Add(mStr)
                        Else
                            SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", eSAFLanguage8, eSAFLanguage5) & ": " & mPartner & sCodeSuffix
                            GoTo CleanUp
                        End If
                    End If
                End With
                GoTo CompanyDone
' A company found by DXCode with no ExportCode is claimed by storing the import code in it. One
' that already has a different export code is left untouched, and a new company is inserted with
' the "_PDImport" suffix.
UpdateCompanyDX:
                If Convert.ToString(tObj.Field("ExportCode")) = "" Then
                    ' Update original record with imported export code
                    tObj.Field("ExportCode") = mPartner
                    tObj.Update()
                    GoTo ReadCompany
                End If
                ' Partner record has another export code
                sCodeSuffix = "_PDImport"
                GoTo InsertCompany
' The same claim-or-duplicate rule applies to a company matched by Code. For example, import code
' "A100" matching Code "A100" with ExportCode "X9" creates a company with Code "A100_PDImport" and
' ExportCode "A100".
UpdateCompanyCode:
                If Convert.ToString(tObj.Field("ExportCode")) = "" Then
                    ' Update original record with imported export code
                    tObj.Field("ExportCode") = mPartner
                    tObj.Update()
                    GoTo ReadCompany
                End If
                ' Partner record has another export code
                sCodeSuffix = "_PDImport"
                GoTo InsertCompany
            End If
' This label is reached directly when the ExportCode lookup matched, or after a claimed record was
' updated. In both cases tObj is positioned on the chosen company.
ReadCompany:
            With tObj
                lCompanyID = CInt(.Field("ID"))
                sCompanyName = Convert.ToString(.Field("Name"))
                sCompanyAddr = Convert.ToString(.Field("LocationAddr"))
            End With
CompanyDone:
            tObj = Nothing
            ' The suffix is cleared so the payer lookup below does not inherit it from the
            ' customer.
            sCodeSuffix = ""

            ' Find the payer by export code, code or DX code
            tObj = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr,ExportCode, SYS_FLAGS FROM GRCompany WHERE ExportCode='" & Replace(mPayer, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
            ' The payer uses the same three-step lookup and claim-or-duplicate rules as the
            ' customer, with its own labels.
            If tObj.EOF Then
                tObj = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE Code='" & Replace(mPayer, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
                If tObj.EOF Then
                    tObj = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE DXCode='" & Replace(mPayer, "'", "''") & "'", "", "", "", eSAFEditRecordSet)
                    If tObj.EOF Then
                    Else
                        GoTo UpdatePayerDX
                    End If
                Else
                    GoTo UpdatePayerCode
                End If
' A new payer gets only code, export code and name. It has no address, default accounts, payment
' term or category, unlike a new customer.
InsertPayer:
                tObj = mSAFConnect.Parent.InitObject("GRCompany", "", "0=1", "", eSAFEditRecordSet)
                With tObj
                    .AddNew()
                    .Field("code") = mPayer & sCodeSuffix
                    .Field("ExportCode") = mPayer
                    .Field("Name") = mPayerName
                    .Update()
                    If .IsValid Then
                        mStr = SStr(safStrings.str_Added) & " " & mSAFConnect.Parent.Translate("GRCompany", eSAFLanguage8, eSAFLanguage5) & ": " & mPayer & sCodeSuffix
                        mLogCol.Add(mStr)

                        lPayerID = CInt(.Field("ID"))
                        sPayerName = mPayerName
                    Else
                        tObj = Nothing
                        If bFirstScan Then
                            mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", eSAFLanguage8, eSAFLanguage5) & ": " & mPayer & sCodeSuffix
                            mLogCol.Add(mStr)
                        Else
                            SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", eSAFLanguage8, eSAFLanguage5) & ": " & mPayer & sCodeSuffix
                            GoTo CleanUp
                        End If
                    End If
                End With
                GoTo PayerDone
UpdatePayerDX:
                If Convert.ToString(tObj.Field("ExportCode")) = "" Then
                    ' Update original record with imported export code
                    tObj.Field("ExportCode") = mPayer
                    tObj.Update()
                    GoTo ReadPayer
                End If
                ' Payer record has another export code
                sCodeSuffix = "_PDImport"
                GoTo InsertPayer
UpdatePayerCode:
                If Convert.ToString(tObj.Field("ExportCode")) = "" Then
                    ' Update original record with imported export code
                    tObj.Field("ExportCode") = mPayer
                    tObj.Update()
                    GoTo ReadPayer
                End If
                ' Payer record has another export code
                sCodeSuffix = "_PDImport"
                GoTo InsertPayer
            End If
ReadPayer:
            With tObj
                lPayerID = CInt(.Field("ID"))
                sPayerName = Convert.ToString(.Field("Name"))
                sPayerAddr = Convert.ToString(.Field("LocationAddr"))
            End With
PayerDone:
            tObj = Nothing
            sCodeSuffix = ""
            ' The payer's default bank account is preferred; if there is none, any account of that
            ' payer is taken. With no account at all, lBankAccID is 0. When lPayerID is 0, the
            ' query is run with 0 as the company ID.
            tObj = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE IsDefault <> 0 AND IDGRCompany = " & lPayerID, "", "", "", eSAFShortRecordset)
            If tObj.EOF Then
                tObj = Nothing
                tObj = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE IDGRCompany = " & lPayerID, "", "", "", eSAFShortRecordset)
            End If
            If Not tObj.EOF Then
                lBankAccID = CInt(tObj.Field("ID"))
            Else
                lBankAccID = 0
            End If
            tObj = Nothing

            '<UPDATE added mTax <> "" criteria
            If lTaxID = 0 And mTax <> "" Then
                ' The tax is looked up by ExportCode. A successful result is cached under the
                ' header tax code, and the row tax lookups later share this cache.
                lTaxID = GetRegisterID("GRTax", mTax, "ExportCode", True, "")
                If lTaxID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", eSAFLanguage8, eSAFLanguage5) & ": " & mTax
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", eSAFLanguage8, eSAFLanguage5) & ": " & mTax
                        GoTo CleanUp
                    End If
                Else
                    gTaxIDColl.Add(mTax, lTaxID)
                End If
            End If

            '<UPDATE added mAccount <> "" criteria
            If lAccountID = 0 And mAccount <> "" Then
                ' The header account name is also passed to GetRegisterID along with the code.
                lAccountID = GetRegisterID("BRAccount", mAccount, "ExportCode", True, mAccountName)
                If lAccountID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mAccount
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mAccount
                        GoTo CleanUp
                    End If
                Else
                    gAccountIDColl.Add(mAccount, lAccountID)
                End If
            End If

            If lTermPaymentID = 0 And mTermPayment <> "" Then
                lTermPaymentID = GetRegisterID("GRTermPayment", mTermPayment, "ExportCode", True, "")
                If lTermPaymentID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTermPayment", eSAFLanguage8, eSAFLanguage5) & ": " & mTermPayment
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTermPayment", eSAFLanguage8, eSAFLanguage5) & ": " & mTermPayment
                        GoTo CleanUp
                    End If
                Else
                    gTermPIDColl.Add(mTermPayment, lTermPaymentID)
                End If
            End If

            '<UPDATE added mPriceList <> "" criteria
            If lPriceListID = 0 And mPriceList <> "" Then
                ' The price list is looked up with an empty key column name, unlike tax, account
                ' or term, which name ExportCode.
                lPriceListID = GetRegisterID("GRPriceList", mPriceList, "", True, "")
                If lPriceListID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRPriceList", eSAFLanguage8, eSAFLanguage5) & ": " & mPriceList
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRPriceList", eSAFLanguage8, eSAFLanguage5) & ": " & mPriceList
                        GoTo CleanUp
                    End If
                Else
                    gPriceListIDColl.Add(mPriceList, lPriceListID)
                End If
            End If

            If lStoreID = 0 And mStore <> "" Then
                ' A pattern holds throughout: calls that pass False as the fourth argument report
                ' failure with the add-error text, and calls that pass True report it with the
                ' missing-register text.
                lStoreID = GetRegisterID("DRStore", mStore, "", False, "")
                If lStoreID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", eSAFLanguage8, eSAFLanguage5) & ": " & mStore
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", eSAFLanguage8, eSAFLanguage5) & ": " & mStore
                        GoTo CleanUp
                    End If
                Else
                    gStoreIDColl.Add(mStore, lStoreID)
                End If
            End If

            If lWorkerID = 0 And mWorker <> "" Then
                lWorkerID = GetRegisterID("EREMPLOYEE", mWorker, "ExportCode", True, "")
                If lWorkerID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", eSAFLanguage8, eSAFLanguage5) & ": " & mWorker
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", eSAFLanguage8, eSAFLanguage5) & ": " & mWorker
                        GoTo CleanUp
                    End If
                Else
                    gWorkerIDColl.Add(mWorker, lWorkerID)
                End If
            End If

            If lProjectID = 0 And mProject <> "" Then
                ' Project and department also pass their import names to GetRegisterID.
                lProjectID = GetRegisterID("GRProject", mProject, "ExportCode", False, mProjectName)
                If lProjectID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", eSAFLanguage8, eSAFLanguage5) & ": " & mProject
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", eSAFLanguage8, eSAFLanguage5) & ": " & mProject
                        GoTo CleanUp
                    End If
                Else
                    gProjectIDColl.Add(mProject, lProjectID)
                End If
            End If

            If lDepartmentID = 0 And mDepartment <> "" Then
                lDepartmentID = GetRegisterID("GRDepartment", mDepartment, "ExportCode", False, mDepartmentName)
                If lDepartmentID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mDepartment
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mDepartment
                        GoTo CleanUp
                    End If
                Else
                    gDepartmentIDColl.Add(mDepartment, lDepartmentID)
                End If
            End If

            ' Each of the ten header register codes follows the same rule: resolve by ExportCode
            ' when not cached, cache on success, log on the validation pass, and stop the row on
            ' the writing pass.
            If lKontoReg1ID = 0 And mKontoReg1 <> "" Then
                lKontoReg1ID = GetRegisterID("GARegister1", mKontoReg1, "ExportCode", False, "")
                If lKontoReg1ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg1
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg1
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg1IDColl.Add(mKontoReg1, lKontoReg1ID)
                End If
            End If

            If lKontoReg2ID = 0 And mKontoReg2 <> "" Then
                lKontoReg2ID = GetRegisterID("GARegister2", mKontoReg2, "ExportCode", False, "")
                If lKontoReg2ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg2
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg2
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg2IDColl.Add(mKontoReg2, lKontoReg2ID)
                End If
            End If

            If lKontoReg3ID = 0 And mKontoReg3 <> "" Then
                lKontoReg3ID = GetRegisterID("GARegister3", mKontoReg3, "ExportCode", False, "")
                If lKontoReg3ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg3
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg3
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg3IDColl.Add(mKontoReg3, lKontoReg3ID)
                End If
            End If

            If lKontoReg4ID = 0 And mKontoReg4 <> "" Then
                lKontoReg4ID = GetRegisterID("GARegister4", mKontoReg4, "ExportCode", False, "")
                If lKontoReg4ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg4
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg4
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg4IDColl.Add(mKontoReg4, lKontoReg4ID)
                End If
            End If

            If lKontoReg5ID = 0 And mKontoReg5 <> "" Then
                lKontoReg5ID = GetRegisterID("GARegister5", mKontoReg5, "ExportCode", False, "")
                If lKontoReg5ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg5
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mKontoReg5
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg5IDColl.Add(mKontoReg5, lKontoReg5ID)
                End If
            End If

            If lKorrespReg1ID = 0 And mKorrespReg1 <> "" Then
                lKorrespReg1ID = GetRegisterID("GBRegister1", mKorrespReg1, "ExportCode", False, "")
                If lKorrespReg1ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg1
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg1
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg1IDColl.Add(mKorrespReg1, lKorrespReg1ID)
                End If
            End If

            If lKorrespReg2ID = 0 And mKorrespReg2 <> "" Then
                lKorrespReg2ID = GetRegisterID("GBRegister2", mKorrespReg2, "ExportCode", False, "")
                If lKorrespReg2ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg2
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg2
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg2IDColl.Add(mKorrespReg2, lKorrespReg2ID)
                End If
            End If

            If lKorrespReg3ID = 0 And mKorrespReg3 <> "" Then
                lKorrespReg3ID = GetRegisterID("GBRegister3", mKorrespReg3, "ExportCode", False, "")
                If lKorrespReg3ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg3
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg3
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg3IDColl.Add(mKorrespReg3, lKorrespReg3ID)
                End If
            End If

            If lKorrespReg4ID = 0 And mKorrespReg4 <> "" Then
                lKorrespReg4ID = GetRegisterID("GBRegister4", mKorrespReg4, "ExportCode", False, "")
                If lKorrespReg4ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg4
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg4
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg4IDColl.Add(mKorrespReg4, lKorrespReg4ID)
                End If
            End If

            If lKorrespReg5ID = 0 And mKorrespReg5 <> "" Then
                lKorrespReg5ID = GetRegisterID("GBRegister5", mKorrespReg5, "ExportCode", False, "")
                If lKorrespReg5ID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg5
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mKorrespReg5
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg5IDColl.Add(mKorrespReg5, lKorrespReg5ID)
                End If
            End If

            'UPDATE default payment term
            If Not (lTermPaymentID = 0) And CLng(mPromptDate.ToOADate()) = 0 And mPenaltyPercent = 0 Then
                ' This runs only when a term was resolved, no prompt date was given and no penalty
                ' percent was given. A default Date converts to an OLE date of 0. In that case
                ' VTermPayment receives the term, the document date and both values.
                VTermPayment(lTermPaymentID, mDocDate, mPromptDate, mPenaltyPercent)
            End If

            ' The user-field part is rebuilt so that mLastDocStr below is made from exactly the
            ' same pieces as the comparison at the top of the header block.
            UFieldsStr = ""
            If UFields.Count > 0 Then
                For Each UField In UFields.Values
                    UFieldsStr = UFieldsStr & UField
                Next UField
            End If

            ' mLastDocStr is stored only on the writing pass. On the validation pass it stays
            ' unchanged, so every row is treated as a new header and its header codes are
            ' validated again.
            If Not bFirstScan Then
                mLastDocStr = mPartner & mPartnerName & mDocDate & mSisKuup & mDealDate & mAccount & mAccountName & mTax & mTaxAmount & _
                              mDocNo & mTermPayment & mCurrency & mRate & mSTLLipp & mPayer & mPayerName & mStore & mDepartment & _
                              mDepartmentName & mProject & mProjectName & mWorker & mKontoReg1 & mKontoReg2 & mKontoReg3 & mKontoReg4 & _
                              mKontoReg5 & mKorrespReg1 & mKorrespReg2 & mKorrespReg3 & mKorrespReg4 & mKorrespReg5 & mRefNo & UFieldsStr
            End If
            If bFirstScan Then
                ' The validation pass skips the duplicate check and all header and booking writes,
                ' and goes straight to row validation.
                GoTo CONTINUE_ROWS
            End If

            ' A duplicate is an existing document of the same type with the same customer, source
            ' document number and deal date. The payer is not part of the key.
            DuplicatesWhere = "IDGRCompany=" & lCompanyID & " and Sourcedocno='" & Replace(mDocNo, "'", "''") & "' and dealdate=" & SQLDate(mDealDate, False, False)
            mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", DuplicatesWhere, "", eSAFEditRecordSet)

            If Not mInvoice.EOF Then
                'Ask user for action, do it for every line, and asking one time after answering SkipAll or AddAll
                If eAction = eActions.eNoAction OrElse eAction = eActions.eAdd OrElse eAction = eActions.eSkip OrElse eAction = eActions.eRecreateBDBookingO Then
                    InputParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(InputParams, "GRcompany") = mPartner
                    ParamsValue(InputParams, "GRcompany", "ReadOnly") = True
                    ParamsValue(InputParams, "SourceDocNo") = mDocNo
                    ParamsValue(InputParams, "SourceDocNo", "ReadOnly") = True
                    ParamsValue(InputParams, "DealDate") = CStr(mDealDate)
                    ParamsValue(InputParams, "DealDate", "ReadOnly") = True

                    ' The recreate choices are offered only when bReCreateBDBookingO is set.
                    If bReCreateBDBookingO Then
                        ParamsValue(InputParams, "Action") = New Object() {SStr(safStrings.str_Add), SStr(safStrings.str_AddAll), SStr(safStrings.str_Skip), SStr(safStrings.str_SkipAll), SStr(safStrings.str_RecreateBDBookingO), SStr(safStrings.str_RecreateBDBookingOAll)}
                    Else
                        ParamsValue(InputParams, "Action") = New Object() {SStr(safStrings.str_Add), SStr(safStrings.str_AddAll), SStr(safStrings.str_Skip), SStr(safStrings.str_SkipAll)}
                    End If

                    ParamsValue(InputParams, "Action", "selectonly") = True
                    ' The default selection repeats the last answer. The first prompt, made with
                    ' eNoAction, defaults to Skip.
                    If eAction = eActions.eNoAction Then
                        ParamsValue(InputParams, "Action", "DefaultValue") = SStr(safStrings.str_Skip)
                    ElseIf eAction = eActions.eAdd Then
                        ParamsValue(InputParams, "Action", "DefaultValue") = SStr(safStrings.str_Add)
                    ElseIf eAction = eActions.eSkip Then
                        ParamsValue(InputParams, "Action", "DefaultValue") = SStr(safStrings.str_Skip)
                    ElseIf eAction = eActions.eRecreateBDBookingO Then
                        ParamsValue(InputParams, "Action", "DefaultValue") = SStr(safStrings.str_RecreateBDBookingO)
                    End If

                    bRet = mCallback.InputBox(1, InputParams, eSAFMsgBoxYesNo, SStr(safStrings.str_DocumentExists))

                    ' A declined prompt sets bNeedCancel and returns "Canceled" without writing
                    ' this invoice.
                    If Not bRet Then
                        bNeedCancel = True
                        SaveRecord = "Canceled"
                        GoTo CleanUp
                    End If

                    ' The chosen text is matched against the same localized strings that filled
                    ' the list. Because text comparison ignores case, differences in case do not
                    ' change the match.
                    Select Case Convert.ToString(ParamsValue(InputParams, "Action"))
                        Case SStr(safStrings.str_Add)
                            eAction = eActions.eAdd
                            ' On this path, mInvoice is still the set that found the duplicate,
                            ' and the new header is added to it. The Add all path without a prompt
                            ' reopens an empty set instead.
                            GoTo InsertInvoice
                        Case SStr(safStrings.str_AddAll)
                            eAction = eActions.eAddAll
                            GoTo InsertInvoice
                        Case SStr(safStrings.str_Skip)
                            eAction = eActions.eSkip
                            bSkipAll = True
                            GoTo SkipRecord
                        Case SStr(safStrings.str_SkipAll)
                            eAction = eActions.eSkipAll
                            bSkipAll = True
                            GoTo SkipRecord
                        Case SStr(safStrings.str_RecreateBDBookingO)
                            eAction = eActions.eRecreateBDBookingO
                            ' The existing invoice is kept as it is: no new header, no rows
                            ' (see bSkipInvoice) and no AfterUpdate. Only the booking is rebuilt and
                            ' then linked to it.
                            bSkipInvoice = True
                            GoTo INSERTBDBOOKINGO
                        Case SStr(safStrings.str_RecreateBDBookingOAll)
                            eAction = eActions.eRecreateBDBookingOAll
                            bSkipInvoice = True
                            GoTo INSERTBDBOOKINGO
                        ' Any answer that matches none of the listed texts is treated as Skip all.
                        Case Else
                            eAction = eActions.eSkipAll
                            bSkipAll = True
                            GoTo SkipRecord
                    End Select
                Else
                    If eAction = eActions.eAddAll Then
                        mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", eSAFEditRecordSet)
                        GoTo InsertInvoice
                    ElseIf eAction = eActions.eSkipAll Then
                        bSkipAll = True
                        GoTo SkipRecord
                    ElseIf eAction = eActions.eRecreateBDBookingOAll Then
                        bSkipInvoice = True
                        GoTo INSERTBDBOOKINGO
                    End If
                End If
            Else
                ' When no duplicate exists, an empty editable set is opened to receive the new
                ' header.
                mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", eSAFEditRecordSet)
            End If

InsertInvoice:
            ' The rows of the new invoice, also one added beside a duplicate, take its customer.
            mPartnerID = lCompanyID
            With mInvoice
                ' Logging is turned off while the header is edited and turned back on in both the
                ' success and the failure branch before leaving the With block.
                .Execute("DisableLogging", Nothing, 0)
                .AddNew()
                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                .Field("IDSAFUser") = mSAFConnect.UserID

                .Field("IDGRDocType") = mDocTypeID
                .Field("IDGRDocSeries") = mDocSeriesID
                .Field("IDGRCurrency") = lCurrencyID
                ' The payer becomes IDPartner, with its name and address, while the customer goes
                ' to IDGRCompany. Either can be 0 when its insert failed on the validation pass.
                .Field("IDPartner") = lPayerID
                .Field("PartnerName") = sPayerName
                .Field("PartnerAddr") = sPayerAddr
                .Field("IDGRCompany") = lCompanyID
                .Field("CompanyName") = sCompanyName
                .Field("CompanyAddr") = sCompanyAddr
                .Field("IDPartnerBAcc") = lBankAccID
                .Field("SourceDocNo") = mDocNo
                .Field("DocDate") = mDocDate
                .Field("DealDate") = mDealDate
                .Field("ReferenceNo") = mRefNo
                .Field("IDGRTax") = lTaxID
                .Field("IDBRAccount") = lAccountID
                .Field("IDGRTermPayment") = lTermPaymentID
                .Field("IDGRPriceList") = lPriceListID
                .Field("PromptDate") = mPromptDate
                .Field("TaxAmount") = mTaxAmount
                .Field("PenaltyPercent") = mPenaltyPercent
                .Field("PriceCut") = mPriceCut
                .Field("ExchangeRate") = mRate
                .Field("Explanation") = mDescription
                .Field("IsApproximated") = mIsApproximated

                .Field("IDWorker") = lWorkerID
                .Field("IDDRStore") = lStoreID
                .Field("IDGRProject") = lProjectID
                .Field("IDGRDepartment") = lDepartmentID
                .Field("IDGARegister1") = lKontoReg1ID
                .Field("IDGARegister2") = lKontoReg2ID
                .Field("IDGARegister3") = lKontoReg3ID
                .Field("IDGARegister4") = lKontoReg4ID
                .Field("IDGARegister5") = lKontoReg5ID
                .Field("IDGBRegister1") = lKorrespReg1ID
                .Field("IDGBRegister2") = lKorrespReg2ID
                .Field("IDGBRegister3") = lKorrespReg3ID
                .Field("IDGBRegister4") = lKorrespReg4ID
                .Field("IDGBRegister5") = lKorrespReg5ID

                ' InRegionFlow is written only for SDInvoice. Other document types are not assumed
                ' to have that column.
                If mDocName = "SDInvoice" Then .Field("InRegionFlow") = mInRegionFlow

                'Update doc level userfields
                For Each UField In UFields.Keys
                    ' Check if Header is Field
                    If Left(UField, 2) = "I_" Then
                        ' Check if Field exists in Table
                        If Not mInvoice.Fields.Exists(UField) Then
                            If bFirstScan Then
                                mStr = SStr(safStrings.str_FieldMissing, UField)
                                mLogCol.Add(mStr)
                            Else
                                ' On the writing pass, a header user field with no matching column
                                ' is skipped silently. It was already reported on the validation
                                ' pass.
                                Continue For
                            End If

                            ' Check if is Register
                        Else
                            With mInvoice.Fields("Link_" & UField)
                                lRegID = GetRegisterID(.LinkObject, UFields(UField), "Code", True, "")

                                If lRegID = 0 Then
                                    If bFirstScan Then
                                        mStr = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & UFields(UField)
                                        mLogCol.Add(mStr)
                                    Else
                                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & UFields(UField)
                                        GoTo CleanUp
                                    End If
                                Else
                                    ' An "I_" column stores the ID of the register record found by
                                    ' Code.
                                    mInvoice.Field(UField) = lRegID
                                    lRegID = 0
                                End If
                            End With
                        End If

                        ' Check if is User
                    ElseIf Left(UField, 2) = "U_" Then
                        ' Check if Field exists in Table
                        If Not mInvoice.Fields.Exists(UField) Then
                            If bFirstScan Then
                                mStr = SStr(safStrings.str_FieldMissing, UField)
                                mLogCol.Add(mStr)
                            Else
                                Continue For
                            End If
                        Else
                            ' Each "U_" value is converted to the column's type. For example, "1"
                            ' becomes True for a boolean column and 1.0 for a double column.
                            ' Because errors are resumed, a value that fails to convert leaves
                            ' that column unset.
                            Select Case mInvoice.Fields(UField).FType
                                Case eSAFDate, eSAFDateTime, eSAFTime
                                    mInvoice.Field(UField) = CDate(UFields(UField))
                                Case eSAFString, eSAFText, eSAFMemo
                                    mInvoice.Field(UField) = UFields(UField)
                                Case eSAFInteger, eSAFLong, eSAFShort, eSAFBlob
                                    mInvoice.Field(UField) = CInt(UFields(UField))
                                Case eSAFBoolean
                                    mInvoice.Field(UField) = CBool(UFields(UField))
                                Case eSAFCurrency
                                    mInvoice.Field(UField) = CDec(UFields(UField))
                                Case eSAFDouble, eSAFFloat, eSAFCurrencyDiff, eSAFCurrencyMC, eSAFUnit
                                    mInvoice.Field(UField) = CDbl(UFields(UField))
                                Case Else
                                    mInvoice.Field(UField) = UFields(UField)
                            End Select
                        End If
                    End If
                Next

                .Update()
                ' A failed header update sets bErrorOccured and returns the platform's reason and
                ' column names. This flag is what causes the invoice to be deleted at the next
                ' header change.
                If .IsValid Then
                    bErrorOccured = False
                    ' The add is written to the platform log only when auditing of adds is enabled
                    ' for this document type.
                    If mSAFConnect.GetAudit(0, "Document", mDocName, 0, eSAFAuditAdd) = eSAFAuditAdd Then
                        mSAFConnect.WriteLog(eSAFLogAdd, mDocName, CInt(.Field("ID")), mDocName & " Added ID:" & .Field("ID") & vbNewLine & "From: PDIMPORT", "", 0)
                    End If
                Else
                    bErrorOccured = True
                    SaveRecord = Convert.ToString(.Attributes(eSAFObjectInvalidReason Or eSAFObjectColumnNames))
                    .Execute("EnableLogging", Nothing, 0)
                    GoTo CleanUp
                End If
                .Execute("EnableLogging", Nothing, 0)
            End With

' This label is reached by falling through after a new header was written, or by GoTo from the
' recreate choices with the existing invoice in mInvoice.
INSERTBDBOOKINGO:
            If bCreateBDBookingO Then
                ' A booking is made only when bCreateBDBookingO is set and the first row of the
                ' invoice carries all three account codes. Rows without them still go to the
                ' invoice.
                If mRealKonto <> "" AndAlso mReatKonto <> "" AndAlso mRAccount <> "" Then
                    If eAction = eActions.eRecreateBDBookingO OrElse eAction = eActions.eRecreateBDBookingOAll Then 'Delete Related BDBookingO document
                        ' On the recreate paths, every booking linked from this invoice through
                        ' gdocrel is deleted from gdocument before a new one is created. The new
                        ' link is added at the next header change.
                        SQL = "delete from gdocument where id in (select idnextdoc from gdocrel where idprevdoc=" & Convert.ToString(mInvoice.Field("id")) & " and prevdocname='sdinvoice' and nextdocname='bdbookingo')"
                        mSAFConnect.ExecuteSQL(SQL, eSAFSQLExecYes)
                    End If

                    mBDBookingO = mSAFConnect.Parent.InitObject("BDBookingO", "", "0=1", "", eSAFEditRecordSet)
                    With mBDBookingO
                        .Execute("DisableLogging", Nothing, 0)
                        .AddNew()
                        .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                        .Field("IDSAFUser") = mSAFConnect.UserID
                        .Field("IDGRDocType") = mBDocTypeID
                        .Field("IDGRDocSeries") = mBDocSeriesID
                        ' SourceDocNo is copied only when bFromSourceDoc is set.
                        If bFromSourceDoc Then .Field("SourceDocNo") = mDocNo
                        .Field("IDGRCurrency") = lCurrencyID
                        .Field("IDPartner") = lPayerID
                        .Field("DealDate") = mDealDate
                        .Field("DocDate") = mDocDate
                        .Field("Explanation") = mDescription
                        .Update()

                        ' A failed booking header sets bErrorOccured and returns its reason. At
                        ' the next header change, the invoice is then deleted as well.
                        If .IsValid Then
                            bErrorOccured = False
                            If mSAFConnect.GetAudit(0, "Document", "BDBookingO", 0, eSAFAuditAdd) = eSAFAuditAdd Then
                                mSAFConnect.WriteLog(eSAFLogAdd, "BDBookingO", CInt(.Field("ID")), "BDBookingO Added ID:" & .Field("ID") & vbNewLine & "From: PDIMPORT", "", 0)
                            End If
                        Else
                            bErrorOccured = True
                            SaveRecord = Convert.ToString(.Attributes(eSAFObjectInvalidReason Or eSAFObjectColumnNames))
                            .Execute("EnableLogging", Nothing, 0)
                            GoTo CleanUp
                        End If
                        .Execute("EnableLogging", Nothing, 0)
                    End With
                End If
            End If

        End If
        ' bSkipAll is kept between calls and is cleared only above, when a different header
        ' arrives. After Skip or Skip all, every later row of that invoice also ends here
        ' without being written.
        If bSkipAll Then GoTo SkipRecord
' This is reached for every row that is not skipped: continuation rows of the current invoice,
' rows that just wrote a header, and all rows on the validation pass.
CONTINUE_ROWS:
        ' The header step reused these locals, so they are cleared here. Otherwise a row without
        ' its own code would inherit the header's ID. For example, header department "D1"
        ' resolving to 12 would otherwise become the row department of a row that has none.
        lTaxID = 0
        lAccountID = 0
        lDepartmentID = 0
        lStoreID = 0
        lProjectID = 0
        lWorkerID = 0
        lKontoReg1ID = 0
        lKontoReg2ID = 0
        lKontoReg3ID = 0
        lKontoReg4ID = 0
        lKontoReg5ID = 0
        lKorrespReg1ID = 0
        lKorrespReg2ID = 0
        lKorrespReg3ID = 0
        lKorrespReg4ID = 0
        lKorrespReg5ID = 0
        lRealKohtID = 0
        lRealKontoID = 0
        lReatKohtID = 0
        lReatKontoID = 0

        'Init lCompanyID from the invoice header, WHERE CLAUSE has grcompany exportcode on invoice level
        'Get lCompanyID (DebCreAcc Company ID) from mPartnerID
        lCompanyID = mPartnerID

        'Get Registers
        On Error Resume Next
        ' The article has no empty-code guard. An empty article code is looked up, and created or
        ' failed, like any other.
        If gArticleIDColl.ContainsKey(mArticle) Then
            lArticleID = gArticleIDColl(mArticle)
        End If

        If mRDepartment <> "" Then
            If gDepartmentIDColl.ContainsKey(mRDepartment) Then
                lDepartmentID = gDepartmentIDColl(mRDepartment)
            End If
        End If

        If mRTax <> "" Then
            If gTaxIDColl.ContainsKey(mRTax) Then
                lTaxID = gTaxIDColl(mRTax)
            End If
        End If
        If mRAccount <> "" Then
            If gAccountIDColl.ContainsKey(mRAccount) Then
                lAccountID = gAccountIDColl(mRAccount)
            End If
        End If
        ' The RealKoht and ReatKoht codes share the department cache, and RealKonto and ReatKonto
        ' share the account cache. A code already resolved as a header department or account is
        ' therefore reused here without another query.
        If mRealKoht <> "" Then
            If gDepartmentIDColl.ContainsKey(mRealKoht) Then
                lRealKohtID = gDepartmentIDColl(mRealKoht)
            End If
        End If
        If mRealKonto <> "" Then
            If gAccountIDColl.ContainsKey(mRealKonto) Then
                lRealKontoID = gAccountIDColl(mRealKonto)
            End If
        End If
        If mReatKoht <> "" Then
            If gDepartmentIDColl.ContainsKey(mReatKoht) Then
                lReatKohtID = gDepartmentIDColl(mReatKoht)
            End If
        End If
        If mReatKonto <> "" Then
            If gAccountIDColl.ContainsKey(mReatKonto) Then
                lReatKontoID = gAccountIDColl(mReatKonto)
            End If
        End If
        If mRStore <> "" Then
            If gStoreIDColl.ContainsKey(mRStore) Then
                lStoreID = gStoreIDColl(mRStore)
            End If
        End If
        If mRProject <> "" Then
            If gProjectIDColl.ContainsKey(mRProject) Then
                lProjectID = gProjectIDColl(mRProject)
            End If
        End If
        If mRWorker <> "" Then
            If gWorkerIDColl.ContainsKey(mRWorker) Then
                lWorkerID = gWorkerIDColl(mRWorker)
            End If
        End If
        If mRKontoReg1 <> "" Then
            If gKontoReg1IDColl.ContainsKey(mRKontoReg1) Then
                lKontoReg1ID = gKontoReg1IDColl(mRKontoReg1)
            End If
        End If
        If mRKontoReg2 <> "" Then
            If gKontoReg2IDColl.ContainsKey(mRKontoReg2) Then
                lKontoReg2ID = gKontoReg2IDColl(mRKontoReg2)
            End If
        End If
        If mRKontoReg3 <> "" Then
            If gKontoReg3IDColl.ContainsKey(mRKontoReg3) Then
                lKontoReg3ID = gKontoReg3IDColl(mRKontoReg3)
            End If
        End If
        If mRKontoReg4 <> "" Then
            If gKontoReg4IDColl.ContainsKey(mRKontoReg4) Then
                lKontoReg4ID = gKontoReg4IDColl(mRKontoReg4)
            End If
        End If
        If mRKontoReg5 <> "" Then
            If gKontoReg5IDColl.ContainsKey(mRKontoReg5) Then
                lKontoReg5ID = gKontoReg5IDColl(mRKontoReg5)
            End If
        End If
        If mRKorrespReg1 <> "" Then
            If gKorrespReg1IDColl.ContainsKey(mRKorrespReg1) Then
                lKorrespReg1ID = gKorrespReg1IDColl(mRKorrespReg1)
            End If
        End If
        If mRKorrespReg2 <> "" Then
            If gKorrespReg2IDColl.ContainsKey(mRKorrespReg2) Then
                lKorrespReg2ID = gKorrespReg2IDColl(mRKorrespReg2)
            End If
        End If
        If mRKorrespReg3 <> "" Then
            If gKorrespReg3IDColl.ContainsKey(mRKorrespReg3) Then
                lKorrespReg3ID = gKorrespReg3IDColl(mRKorrespReg3)
            End If
        End If
        If mRKorrespReg4 <> "" Then
            If gKorrespReg4IDColl.ContainsKey(mRKorrespReg4) Then
                lKorrespReg4ID = gKorrespReg4IDColl(mRKorrespReg4)
            End If
        End If
        If mRKorrespReg5 <> "" Then
            If gKorrespReg5IDColl.ContainsKey(mRKorrespReg5) Then
                lKorrespReg5ID = gKorrespReg5IDColl(mRKorrespReg5)
            End If
        End If
        If mRRetailTax <> "" Then
            If gTaxIDColl.ContainsKey(mRRetailTax) Then
                lRetailTaxID = gTaxIDColl(mRRetailTax)
            End If
        End If
        On Error Resume Next
        If lArticleID = 0 Then
            ' Articles are looked up by ExportCode, with the article name passed along. Success is
            ' cached for the rest of the import.
            lArticleID = GetRegisterID("GRArticle", mArticle, "ExportCode", False, mArticleName)
            If lArticleID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRArticle", eSAFLanguage8, eSAFLanguage5) & ": " & mArticle
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRArticle", eSAFLanguage8, eSAFLanguage5) & ": " & mArticle
                    GoTo CleanUp
                End If
            Else
                gArticleIDColl.Add(mArticle, lArticleID)
            End If
        End If

        ' Get the unit from the article
        tObj = mSAFServer.InitObject("Select A.IDGRUnit from GRARticle A where A.ID=" & lArticleID, "", "", "", eSAFEditRecordSet)
        ' The unit is read from the resolved article. When the article was not found, the read
        ' fails and is resumed, so lUnitID keeps its earlier value.
        lUnitID = CInt(tObj.Field("IDGRUnit"))
        tObj = Nothing

        ' Convert quantity to the base unit
        dBaseQuantity = BaseQuantity(lUnitID, lUnitID, mQuantity)
        '================================================================
        ' Check for missing row registers
        '================================================================
        If lDepartmentID = 0 And mRDepartment <> "" Then
            ' Row registers follow the header rules: they are resolved only when not cached and
            ' not empty, cached on success, logged on the validation pass and fatal to the row on
            ' the writing pass.
            lDepartmentID = GetRegisterID("GRDepartment", mRDepartment, "ExportCode", False, mRDepartmentName)
            If lDepartmentID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mRDepartment
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mRDepartment
                    GoTo CleanUp
                End If
            Else
                gDepartmentIDColl.Add(mRDepartment, lDepartmentID)
            End If
        End If

        ' RealKoht and ReatKoht are plain departments. They get separate IDs because the two row
        ' inserts below use them on different sides.
        If lRealKohtID = 0 And mRealKoht <> "" Then
            lRealKohtID = GetRegisterID("GRDepartment", mRealKoht, "ExportCode", False, "")
            If lRealKohtID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mRealKoht
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mRealKoht
                    GoTo CleanUp
                End If
            Else
                gDepartmentIDColl.Add(mRealKoht, lRealKohtID)
            End If
        End If

        If lReatKohtID = 0 And mReatKoht <> "" Then
            lReatKohtID = GetRegisterID("GRDepartment", mReatKoht, "ExportCode", False, "")
            If lReatKohtID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mReatKoht
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", eSAFLanguage8, eSAFLanguage5) & ": " & mReatKoht
                    GoTo CleanUp
                End If
            Else
                gDepartmentIDColl.Add(mReatKoht, lReatKohtID)
            End If
        End If

        ' RealKonto and ReatKonto must already exist as accounts. The booking row needs RealKonto,
        ' and ReatKonto replaces the row account when a booking is made.
        If lRealKontoID = 0 And mRealKonto <> "" Then
            lRealKontoID = GetRegisterID("BRAccount", mRealKonto, "ExportCode", True, "")
            If lRealKontoID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mRealKonto
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mRealKonto
                    GoTo CleanUp
                End If
            Else
                gAccountIDColl.Add(mRealKonto, lRealKontoID)
            End If
        End If

        If lReatKontoID = 0 And mReatKonto <> "" Then
            lReatKontoID = GetRegisterID("BRAccount", mReatKonto, "ExportCode", True, "")
            If lReatKontoID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mReatKonto
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mReatKonto
                    GoTo CleanUp
                End If
            Else
                gAccountIDColl.Add(mReatKonto, lReatKontoID)
            End If
        End If

        If lTaxID = 0 And mRTax <> "" Then
            lTaxID = GetRegisterID("GRTax", mRTax, "ExportCode", True, "")
            If lTaxID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", eSAFLanguage8, eSAFLanguage5) & ": " & mRTax
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", eSAFLanguage8, eSAFLanguage5) & ": " & mRTax
                    GoTo CleanUp
                End If
            Else
                gTaxIDColl.Add(mRTax, lTaxID)
            End If
        End If
        If bJae Then
            ' The retail tax is resolved only when bJae is set. Outside that mode, mRRetailTax is
            ' ignored and no retail columns are written.
            If lRetailTaxID = 0 And mRRetailTax <> "" Then
                lRetailTaxID = GetRegisterID("GRTax", mRRetailTax, "ExportCode", True, "")
                If lRetailTaxID = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", eSAFLanguage8, eSAFLanguage5) & ": " & mRRetailTax
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", eSAFLanguage8, eSAFLanguage5) & ": " & mRRetailTax
                        GoTo CleanUp
                    End If
                Else
                    gTaxIDColl.Add(mRRetailTax, lRetailTaxID)
                End If
            End If
        End If
        If lAccountID = 0 And mRAccount <> "" Then
            lAccountID = GetRegisterID("BRAccount", mRAccount, "ExportCode", True, mRAccountName)
            If lAccountID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mRAccount
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", eSAFLanguage8, eSAFLanguage5) & ": " & mRAccount
                    GoTo CleanUp
                End If
            Else
                gAccountIDColl.Add(mRAccount, lAccountID)
            End If
        End If

        If lStoreID = 0 And mRStore <> "" Then
            lStoreID = GetRegisterID("DRStore", mRStore, "", False, "")
            If lStoreID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", eSAFLanguage8, eSAFLanguage5) & ": " & mRStore
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", eSAFLanguage8, eSAFLanguage5) & ": " & mRStore
                    GoTo CleanUp
                End If
            Else
                gStoreIDColl.Add(mRStore, lStoreID)
            End If
        End If

        If lWorkerID = 0 And mRWorker <> "" Then
            lWorkerID = GetRegisterID("EREMPLOYEE", mRWorker, "ExportCode", True, "")
            If lWorkerID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", eSAFLanguage8, eSAFLanguage5) & ": " & mRWorker
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", eSAFLanguage8, eSAFLanguage5) & ": " & mRWorker
                    GoTo CleanUp
                End If
            Else
                gWorkerIDColl.Add(mRWorker, lWorkerID)
            End If
        End If

        If lProjectID = 0 And mRProject <> "" Then
            lProjectID = GetRegisterID("GRProject", mRProject, "ExportCode", False, mRProjectName)
            If lProjectID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", eSAFLanguage8, eSAFLanguage5) & ": " & mRProject
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", eSAFLanguage8, eSAFLanguage5) & ": " & mRProject
                    GoTo CleanUp
                End If
            Else
                gProjectIDColl.Add(mRProject, lProjectID)
            End If
        End If

        If lKontoReg1ID = 0 And mRKontoReg1 <> "" Then
            lKontoReg1ID = GetRegisterID("GARegister1", mRKontoReg1, "ExportCode", False, "")
            If lKontoReg1ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg1
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg1
                    GoTo CleanUp
                End If
            Else
                gKontoReg1IDColl.Add(mRKontoReg1, lKontoReg1ID)
            End If
        End If

        If lKontoReg2ID = 0 And mRKontoReg2 <> "" Then
            lKontoReg2ID = GetRegisterID("GARegister2", mRKontoReg2, "ExportCode", False, "")
            If lKontoReg2ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg2
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg2
                    GoTo CleanUp
                End If
            Else
                gKontoReg2IDColl.Add(mRKontoReg2, lKontoReg2ID)
            End If
        End If

        If lKontoReg3ID = 0 And mRKontoReg3 <> "" Then
            lKontoReg3ID = GetRegisterID("GARegister3", mRKontoReg3, "ExportCode", False, "")
            If lKontoReg3ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg3
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg3
                    GoTo CleanUp
                End If
            Else
                gKontoReg3IDColl.Add(mRKontoReg3, lKontoReg3ID)
            End If
        End If

        If lKontoReg4ID = 0 And mRKontoReg4 <> "" Then
            lKontoReg4ID = GetRegisterID("GARegister4", mRKontoReg4, "ExportCode", False, "")
            If lKontoReg4ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg4
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg4
                    GoTo CleanUp
                End If
            Else
                gKontoReg4IDColl.Add(mRKontoReg4, lKontoReg4ID)
            End If
        End If

        If lKontoReg5ID = 0 And mRKontoReg5 <> "" Then
            lKontoReg5ID = GetRegisterID("GARegister5", mRKontoReg5, "ExportCode", False, "")
            If lKontoReg5ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg5
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mRKontoReg5
                    GoTo CleanUp
                End If
            Else
                gKontoReg5IDColl.Add(mRKontoReg5, lKontoReg5ID)
            End If
        End If

        If lKorrespReg1ID = 0 And mRKorrespReg1 <> "" Then
            lKorrespReg1ID = GetRegisterID("GBRegister1", mRKorrespReg1, "ExportCode", False, "")
            If lKorrespReg1ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg1
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg1
                    GoTo CleanUp
                End If
            Else
                gKorrespReg1IDColl.Add(mRKorrespReg1, lKorrespReg1ID)
            End If
        End If

        If lKorrespReg2ID = 0 And mRKorrespReg2 <> "" Then
            lKorrespReg2ID = GetRegisterID("GBRegister2", mRKorrespReg2, "ExportCode", False, "")
            If lKorrespReg2ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg2
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg2
                    GoTo CleanUp
                End If
            Else
                gKorrespReg2IDColl.Add(mRKorrespReg2, lKorrespReg2ID)
            End If
        End If

        If lKorrespReg3ID = 0 And mRKorrespReg3 <> "" Then
            lKorrespReg3ID = GetRegisterID("GBRegister3", mRKorrespReg3, "ExportCode", False, "")
            If lKorrespReg3ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg3
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg3
                    GoTo CleanUp
                End If
            Else
                gKorrespReg3IDColl.Add(mRKorrespReg3, lKorrespReg3ID)
            End If
        End If

        If lKorrespReg4ID = 0 And mRKorrespReg4 <> "" Then
            lKorrespReg4ID = GetRegisterID("GBRegister4", mRKorrespReg4, "ExportCode", False, "")
            If lKorrespReg4ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg4
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg4
                    GoTo CleanUp
                End If
            Else
                gKorrespReg4IDColl.Add(mRKorrespReg4, lKorrespReg4ID)
            End If
        End If

        If lKorrespReg5ID = 0 And mRKorrespReg5 <> "" Then
            lKorrespReg5ID = GetRegisterID("GBRegister5", mRKorrespReg5, "ExportCode", False, "")
            If lKorrespReg5ID = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg5
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", eSAFLanguage8, eSAFLanguage5) & ": " & mRKorrespReg5
                    GoTo CleanUp
                End If
            Else
                gKorrespReg5IDColl.Add(mRKorrespReg5, lKorrespReg5ID)
            End If
        End If
        '================================================================
        'Check for Row fields
        '================================================================
        If bFirstScan Then
            ' On the validation pass, the row user fields are checked against the row table, named
            ' mDocName plus "row", in the same way the header fields were checked.
            tObj = mSAFConnect.Parent.InitObject(mDocName & "row", "", "1=0", "", eSAFEditRecordSet)

            For Each UField In RFields.Keys
                ' Check if Header is Field
                If Left(UField, 2) = "I_" Then
                    ' Check if Field exists in Table
                    If Not tObj.Fields.Exists(UField) Then
                        mStr = SStr(safStrings.str_FieldMissing, UField)
                        mLogCol.Add(mStr)
                        ' Check if is Register
                    Else
                        With tObj.Fields("Link_" & UField)
                            lRegID = GetRegisterID(.LinkObject, RFields(UField), "Code", True, "")

                            If lRegID = 0 Then
                                If bFirstScan Then
                                    mStr = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & RFields(UField)
                                    mLogCol.Add(mStr)
                                Else
                                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & RFields(UField)
                                    GoTo CleanUp
                                End If
                            Else
                                lRegID = 0
                            End If
                        End With
                    End If
                    ' Check if is User
                ElseIf Left(UField, 2) = "U_" Then
                    ' Check if Field exists in Table
                    If Not tObj.Fields.Exists(UField) Then
                        mStr = SStr(safStrings.str_FieldMissing, UField)
                        mLogCol.Add(mStr)
                    End If
                End If
            Next
            tObj = Nothing
        End If

        If bFirstScan Then
            ' The validation pass ends here for every row it reaches, after all codes have been
            ' resolved or logged.
            SaveRecord = "FirstScanOK!"
            Exit Function
        End If

        '****************************************************************
        ' Start Writing document's rows
        '****************************************************************
        If bJae Then
            ' The retail tax percent is read from GRTax. If the ID is 0, no row is found and the
            ' retail columns are left out of the insert.
            tObj = mSAFConnect.Parent.InitObject("SELECT ID, TaxPercent FROM GRTax WHERE ID=" & lRetailTaxID, "", "", "", eSAFShortRecordset)
            If Not tObj Is Nothing Then
                If Not tObj.EOF Then
                    mRRetailTax = CStr(tObj.Field("TaxPercent"))
                    If mRRetailTax <> "" Then
                        ' The tax contained in a tax-inclusive retail amount is the amount minus
                        ' the amount divided by one plus the rate. For example, 120 at 20 percent
                        ' gives 120 - 120/1.2 = 20.
                        mRRetailTaxAmount = CDec(CStr(mRRetailAmount - (mRRetailAmount / (1 + mRRetailTax / 100))))
                        ' The three retail columns are added to the column list and the value list
                        ' at the same position, right after IDGRCompany, so the two lists stay
                        ' aligned.
                        RSELFieldsList = ", RetailAmount, IDRetailTax, RetailTaxAmount"
                        RSELFieldsValues = ", " & SQLDouble(CDbl(mRRetailAmount)) & ", " & If(lRetailTaxID = 0, "NULL", CStr(lRetailTaxID)) & ", " & SQLDouble(CDbl(mRRetailTaxAmount))
                    End If
                End If
            End If
            tObj = Nothing
        End If
        ' With bSkipInvoice set, only the booking is being rebuilt, so no row is added to the
        ' existing invoice.
        If Not bSkipInvoice Then
            tObj = mSAFConnect.Parent.InitObject(mDocName & "row", "", "1=0", "", eSAFEditRecordSet)
            For Each UField In RFields.Keys
                ' Check if Header is Field
                If Left(UField, 2) = "I_" Then
                    ' Check if Field exists in Table
                    If Not tObj.Fields.Exists(UField) Then
                        If bFirstScan Then
                            mStr = SStr(safStrings.str_FieldMissing, UField)
                            mLogCol.Add(mStr)
                        Else
                            Continue For
                        End If

                        ' Check if is Register
                    Else
                        With tObj.Fields("Link_" & UField)
                            lRegID = GetRegisterID(.LinkObject, RFields(UField), "Code", True, "")

                            If lRegID = 0 Then
                                If bFirstScan Then
                                    mStr = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & RFields(UField)
                                    mLogCol.Add(mStr)
                                Else
                                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & UField & ": " & RFields(UField)
                                    GoTo CleanUp
                                End If
                            Else
                                ' A register ID is written as its text form, cast to
                                ' nvarchar(255), matching the columns into which "I_" values are
                                ' inserted here.
                                RFieldsValues = RFieldsValues & ", cast(" & lRegID & " as nvarchar(255)) "
                                RFieldsList = RFieldsList & ", " & UField
                                lRegID = 0
                            End If
                        End With
                    End If

                    ' Check if is User
                ElseIf Left(UField, 2) = "U_" Then
                    ' Check if Field exists in Table
                    If Not tObj.Fields.Exists(UField) Then
                        If bFirstScan Then
                            mStr = SStr(safStrings.str_FieldMissing, UField)
                            mLogCol.Add(mStr)
                        Else
                            Continue For
                        End If
                    Else
                        ' Date values are written only when IsDate accepts them, and otherwise the
                        ' column is left out. Empty numbers become 0. All other types are written
                        ' as quoted text with apostrophes doubled.
                        Select Case tObj.Fields(UField).FType
                            Case eSAFDate, eSAFDateTime, eSAFTime
                                If IsDate(RFields(UField)) Then
                                    RFieldsValues = RFieldsValues & ", " & SQLDate(RFields(UField), True, True)
                                    RFieldsList = RFieldsList & ", " & UField
                                End If
                            Case eSAFCurrency, eSAFDouble, eSAFFloat, eSAFCurrencyDiff, eSAFCurrencyMC, eSAFUnit
                                If RFields(UField) = "" Then
                                    RFieldsValues = RFieldsValues & ", 0"
                                    RFieldsList = RFieldsList & ", " & UField
                                Else
                                    RFieldsValues = RFieldsValues & ", " & SQLDouble(RFields(UField))
                                    RFieldsList = RFieldsList & ", " & UField
                                End If
                            Case Else
                                RFieldsValues = RFieldsValues & ", '" & Replace(RFields(UField), "'", "''") & "'"
                                RFieldsList = RFieldsList & ", " & UField
                        End Select
                    End If
                End If
            Next
            tObj = Nothing

            ' When a booking is made for this row, the invoice row takes ReatKonto as its account
            ' and ReatKoht as its department. Otherwise it takes the row's own account and
            ' department.
            If bCreateBDBookingO AndAlso mRealKonto <> "" AndAlso mReatKonto <> "" AndAlso mRAccount <> "" AndAlso Not bErrorOccured Then
                ' INSERT ... SELECT from GRArticle copies ArticleType and the unit from the
                ' article. It also takes the article name when no name was imported. If no article
                ' with that ID exists, no row is inserted. Each IF(id = 0, "NULL", id) writes NULL
                ' for an unresolved optional register.
                SQL = "INSERT INTO " & mDocName & "Row (Quantity, BaseQuantity,Amount,TaxAmount, UnitPrice, explanation, Name, ArticleType, IDGRTax, IDGRArticle, IDGRUnit, IDBRAccount, ID" & mDocName & ", IDGRDepartment, IDGRCompany" & RSELFieldsList & ", IDDRStore, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 " & RFieldsList & " )  SELECT " & SQLDouble(mQuantity) & ", " & SQLDouble(dBaseQuantity) & ", " & SQLDouble(mAmount) & ", " & SQLDouble(mRTaxAmount) & ", " & SQLDouble(mUnitPrice) & ", '" & Replace(mRSelgitus, "'", "''", 1, -1, CompareMethod.Text) & "', " & If(mArticleName = "", "A.Name", "'" & Replace(mArticleName, "'", "''") & "'") & ", A.ArticleType, " & _
                      If(lTaxID = 0, "NULL", CStr(lTaxID)) & ", A.ID, A.IDGRUnit, " & If(lReatKontoID = 0, "NULL", CStr(lReatKontoID)) & ", " & _
                      mInvoice.Field("ID") & ", " & If(lReatKohtID = 0, "NULL", CStr(lReatKohtID)) & ", " & lCompanyID & RSELFieldsValues & ", " & _
                      If(lStoreID = 0, "NULL", CStr(lStoreID)) & ", " & If(lProjectID = 0, "NULL", CStr(lProjectID)) & ", " & _
                      If(lWorkerID = 0, "NULL", CStr(lWorkerID)) & ", " & If(lKontoReg1ID = 0, "NULL", CStr(lKontoReg1ID)) & ", " & _
                      If(lKontoReg2ID = 0, "NULL", CStr(lKontoReg2ID)) & ", " & If(lKontoReg3ID = 0, "NULL", CStr(lKontoReg3ID)) & ", " & _
                      If(lKontoReg4ID = 0, "NULL", CStr(lKontoReg4ID)) & ", " & If(lKontoReg5ID = 0, "NULL", CStr(lKontoReg5ID)) & ", " & _
                      If(lKorrespReg1ID = 0, "NULL", CStr(lKorrespReg1ID)) & ", " & If(lKorrespReg2ID = 0, "NULL", CStr(lKorrespReg2ID)) & ", " & _
                      If(lKorrespReg3ID = 0, "NULL", CStr(lKorrespReg3ID)) & ", " & If(lKorrespReg4ID = 0, "NULL", CStr(lKorrespReg4ID)) & ", " & _
                      If(lKorrespReg5ID = 0, "NULL", CStr(lKorrespReg5ID)) & RFieldsValues & " FROM GRArticle A WHERE A.ID=" & lArticleID
            Else
                ' This branch is identical except that the account and department come from the
                ' row's own codes instead of ReatKonto and ReatKoht.
                SQL = "INSERT INTO " & mDocName & "Row (Quantity, BaseQuantity,Amount,TaxAmount, UnitPrice, explanation, Name, ArticleType, IDGRTax, IDGRArticle, IDGRUnit, IDBRAccount, ID" & mDocName & ", IDGRDepartment, IDGRCompany" & RSELFieldsList & ", IDDRStore, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 " & RFieldsList & " )  SELECT " & SQLDouble(mQuantity) & ", " & SQLDouble(dBaseQuantity) & ", " & SQLDouble(mAmount) & ", " & SQLDouble(mRTaxAmount) & ", " & SQLDouble(mUnitPrice) & ", '" & Replace(mRSelgitus, "'", "''", 1, -1, CompareMethod.Text) & "', " & If(mArticleName = "", "A.Name", "'" & Replace(mArticleName, "'", "''") & "'") & ", A.ArticleType, " & _
                      If(lTaxID = 0, "NULL", CStr(lTaxID)) & ", A.ID, A.IDGRUnit, " & If(lAccountID = 0, "NULL", CStr(lAccountID)) & ", " & _
                      mInvoice.Field("ID") & ", " & If(lDepartmentID = 0, "NULL", CStr(lDepartmentID)) & ", " & lCompanyID & RSELFieldsValues & ", " & _
                      If(lStoreID = 0, "NULL", CStr(lStoreID)) & ", " & If(lProjectID = 0, "NULL", CStr(lProjectID)) & ", " & _
                      If(lWorkerID = 0, "NULL", CStr(lWorkerID)) & ", " & If(lKontoReg1ID = 0, "NULL", CStr(lKontoReg1ID)) & ", " & _
                      If(lKontoReg2ID = 0, "NULL", CStr(lKontoReg2ID)) & ", " & If(lKontoReg3ID = 0, "NULL", CStr(lKontoReg3ID)) & ", " & _
                      If(lKontoReg4ID = 0, "NULL", CStr(lKontoReg4ID)) & ", " & If(lKontoReg5ID = 0, "NULL", CStr(lKontoReg5ID)) & ", " & _
                      If(lKorrespReg1ID = 0, "NULL", CStr(lKorrespReg1ID)) & ", " & If(lKorrespReg2ID = 0, "NULL", CStr(lKorrespReg2ID)) & ", " & _
                      If(lKorrespReg3ID = 0, "NULL", CStr(lKorrespReg3ID)) & ", " & If(lKorrespReg4ID = 0, "NULL", CStr(lKorrespReg4ID)) & ", " & _
                      If(lKorrespReg5ID = 0, "NULL", CStr(lKorrespReg5ID)) & RFieldsValues & " FROM GRArticle A WHERE A.ID=" & lArticleID
            End If
            ' ExecuteSQL reports success as a Boolean.
            bExec = mSAFConnect.ExecuteSQL(SQL, eSAFSQLExecYes)

            If Not bExec Then
                ' A failure sets the flag that makes the next header change delete the invoice
                ' and its booking, even when later rows of the invoice are written.
                bErrorOccured = True
                GoTo CleanUp
            End If
        End If
        ' The booking row is added only when the invoice row succeeded and the booking header
        ' exists from this invoice's first row.
        If bCreateBDBookingO AndAlso mRealKonto <> "" AndAlso mReatKonto <> "" AndAlso mRAccount <> "" AndAlso Not bErrorOccured Then

            ' The debit side gets RealKonto and RealKoht, and the credit side gets the row account
            ' and row department. Project, store and GARegister1 to 5 are written identically on
            ' both sides. The amount is the retail amount, and 28 columns are matched by 28
            ' values.
            SQL = "INSERT INTO BDBookingORow (Amount, Quantity, IDGRArticle, IDD_Account,IDC_Account, IDBDBookingO, IDD_GRDepartment, IDC_GRDepartment, IDD_GRProject, IDC_GRProject, IDWorker, IDD_DRStore, IDC_DRStore, IDD_GARegister1, IDC_GARegister1, IDD_GARegister2, IDC_GARegister2, IDD_GARegister3, IDC_GARegister3, IDD_GARegister4, IDC_GARegister4, IDD_GARegister5, IDC_GARegister5 , IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 ) " & _
                  "SELECT " & SQLDouble(mRRetailAmount) & ", " & SQLDouble(mQuantity) & ",A.ID, " & _
                  If(lRealKontoID = 0, "NULL", CStr(lRealKontoID)) & ", " & If(lAccountID = 0, "NULL", CStr(lAccountID)) & ", " & mBDBookingO.Field("ID") & ", " & _
                  If(lRealKohtID = 0, "NULL", CStr(lRealKohtID)) & ", " & If(lDepartmentID = 0, "NULL", CStr(lDepartmentID)) & ", " & _
                  If(lProjectID = 0, "NULL", CStr(lProjectID)) & ", " & If(lProjectID = 0, "NULL", CStr(lProjectID)) & ", " & If(lWorkerID = 0, "NULL", CStr(lWorkerID)) & ", " & _
                  If(lStoreID = 0, "NULL", CStr(lStoreID)) & ", " & If(lStoreID = 0, "NULL", CStr(lStoreID)) & ", " & If(lKontoReg1ID = 0, "NULL", CStr(lKontoReg1ID)) & ", " & _
                  If(lKontoReg1ID = 0, "NULL", CStr(lKontoReg1ID)) & ", " & If(lKontoReg2ID = 0, "NULL", CStr(lKontoReg2ID)) & ", " & If(lKontoReg2ID = 0, "NULL", CStr(lKontoReg2ID)) & ", " & _
                  If(lKontoReg3ID = 0, "NULL", CStr(lKontoReg3ID))

            ' The statement is finished in a second step with the remaining register pairs and the
            ' single GBRegister columns, so the value order must continue exactly where the first
            ' part stopped.
            SQL = SQL & ", " & _
                  If(lKontoReg3ID = 0, "NULL", CStr(lKontoReg3ID)) & ", " & If(lKontoReg4ID = 0, "NULL", CStr(lKontoReg4ID)) & ", " & _
                  If(lKontoReg4ID = 0, "NULL", CStr(lKontoReg4ID)) & ", " & If(lKontoReg5ID = 0, "NULL", CStr(lKontoReg5ID)) & ", " & _
                  If(lKontoReg5ID = 0, "NULL", CStr(lKontoReg5ID)) & ", " & If(lKorrespReg1ID = 0, "NULL", CStr(lKorrespReg1ID)) & ", " & _
                  If(lKorrespReg2ID = 0, "NULL", CStr(lKorrespReg2ID)) & ", " & If(lKorrespReg3ID = 0, "NULL", CStr(lKorrespReg3ID)) & ", " & _
                  If(lKorrespReg4ID = 0, "NULL", CStr(lKorrespReg4ID)) & ", " & If(lKorrespReg5ID = 0, "NULL", CStr(lKorrespReg5ID)) & " FROM GRArticle A WHERE A.ID=" & lArticleID

            bExec = mSAFConnect.ExecuteSQL(SQL, eSAFSQLExecYes)

            If Not bExec Then
                bErrorOccured = True
                GoTo CleanUp
            End If
            ' A successful booking row clears the flag again.
            bErrorOccured = False
        End If

        SaveRecord = "OK!"
        Exit Function

SkipRecord:
        ' The references are dropped, so the next header change finds nothing to link, finish or
        ' delete for a skipped invoice.
        mInvoice = Nothing
        mBDBookingO = Nothing
        SaveRecord = SStr(safStrings.str_Skipped)
        Exit Function

CleanUp:
        ActionParams = Nothing
        tObj = Nothing
        ' Failures that set no message, such as a failed row insert, get the generic insert-error
        ' text. An empty result therefore never means success.
        If SaveRecord = "" Then SaveRecord = SStr(safStrings.str_ErrInsertRecord)
    End Function

End Class
