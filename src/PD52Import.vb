' Imports a fixed-width text file of invoice rows into SAF sales or purchase invoices. A letter in
' the file name decides which kind. ImportData reads every line and makes two passes over them:
' CheckRowData cuts each line into the m* fields, and SaveRecord turns the codes into database IDs
' through the shared case-insensitive g*IDColl caches, adding companies and some registers as it
' goes. The first pass only resolves codes and collects messages in mLogCol; if a lookup or insert
' failed, the user decides whether the second pass runs. The second pass groups consecutive rows
' with the same header fields into one invoice, inserts each row with SQL, and runs AfterUpdate
' when the header changes and once more at the end. Results go to a message form and to a .err
' file beside the input, and a file that went through both passes is renamed with .old appended.
Option Compare Text

Imports System.IO
Imports Mellaria.SAF.VB6Helper

Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The ProgId is the name COM clients use to create this plugin, so renaming the class does not
''' change how the host finds it.
''' </summary>
<ProgId("PD52Import_NET.PD52Import")> _
Public Class PD52Import
    Implements SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through the Callback property. ImportData and SaveRecord use it for the
    ''' progress gauge, for message boxes and for the duplicate-invoice prompt.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Parameter set created in Class_Initialize that holds the NeedLicense flags; the host reads
    ''' and replaces it through the Properties property.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams

    'CONST START
    Private mFileRow As String
    ''' <summary>
    ''' The single letter taken from the file name. "M" selects SDInvoice, "O" or "J" select
    ''' PDInvoice, and any other letter stops the import.
    ''' </summary>
    Private mImportType As String
    ''' <summary>
    ''' Recordset of the invoice header that is receiving rows in the second pass. It is kept across
    ''' SaveRecord calls so later rows with the same header insert under its ID. It is cleared after
    ''' its AfterUpdate runs or when the invoice is skipped.
    ''' </summary>
    Private mInvoice As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' SAF object name of the document. The row insert also builds its table and key column from
    ''' it: SDInvoice gives table SDInvoiceRow and column IDSDInvoice.
    ''' </summary>
    Private mDocName As String
    Private mLastSaved As String
    ''' <summary>
    ''' Document type and series come from the user's options for mDocName. A zero for either stops
    ''' the import before any line is processed.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    'CONST END

    'HEADER START
    Private mPartnerName As String
    ''' <summary>
    ''' Header fields, filled again by CheckRowData for every line, because each line repeats the
    ''' header of its invoice. SaveRecord joins them into one key and compares it with mLastDocStr
    ''' to tell where one invoice ends and the next begins.
    ''' </summary>
    Private mPartner As String
    Private mPayer As String
    Private mPayerName As String
    Private mWorker As String
    Private mProject As String
    Private mProjectName As String
    ''' <summary>
    ''' A missing date is held as the OLE zero date, whose ToOADate is 0. CheckRowData and
    ''' SaveRecord test for missing dates with CLng(...ToOADate) = 0.
    ''' </summary>
    Private mDocDate As Date
    Private mDealDate As Date
    Private mAccount As String
    Private mAccountName As String
    Private mTax As String
    Private mTaxAmount As Double
    Private mDocNo As String
    Private mTermPayment As String
    Private mPromptDate As Date
    Private mPenaltyPercent As Double
    Private mPriceList As String
    Private mPriceCut As Double
    Private mCurrency As String
    Private mRate As Double
    Private mDescription As String
    Private mDepartment As String
    Private mDepartmentName As String
    Private mStore As String
    Private mKontoReg1 As String
    Private mKontoReg2 As String
    Private mKontoReg3 As String
    Private mKontoReg4 As String
    Private mKontoReg5 As String
    Private mKorrespReg1 As String
    Private mKorrespReg2 As String
    Private mKorrespReg3 As String
    Private mKorrespReg4 As String
    Private mKorrespReg5 As String
    ''' <summary>
    ''' Header key of the invoice held in mInvoice. It is written only in the second pass and
    ''' cleared when a header fails to save, so the next row builds that header again.
    ''' </summary>
    Private mLastDocStr As String
    'HEADER END

    'ROW START
    Private mAmount As Decimal
    ''' <summary>
    ''' Row fields, also reset and refilled by CheckRowData for every line; SaveRecord reads them
    ''' after the header part to build one invoice row.
    ''' </summary>
    Private mArticle As String
    Private mArticleName As String
    Private mRTax As String
    Private mRTaxAmount As Double
    Private mRAccount As String
    Private mRAccountName As String
    Private mQuantity As Double
    Private mRDepartment As String
    Private mRDepartmentName As String
    Private mRWorker As String
    Private mRStore As String
    Private mRProject As String
    Private mRProjectName As String
    Private mRKontoReg1 As String
    Private mRKontoReg2 As String
    Private mRKontoReg3 As String
    Private mRKontoReg4 As String
    Private mRKontoReg5 As String
    Private mRKorrespReg1 As String
    Private mRKorrespReg2 As String
    Private mRKorrespReg3 As String
    Private mRKorrespReg4 As String
    Private mRKorrespReg5 As String
    Private mRRetailTax As String
    Private mRRetailAmount As String
    Private mRRetailTaxAmount As String
    ''' <summary>
    ''' Number of characters read for the description, starting at column 163. It comes from the
    ''' user option 52TxtImport.ExplanationLength, with 100 when the option is unset.
    ''' </summary>
    Private mExplanationLen As Integer
    Private mSisKuup As Date
    Private mSTLLipp As String
    Private mTellimLipp As String
    ''' <summary>
    ''' True for O and J files. Only then does SaveRecord resolve the retail tax and write the
    ''' retail columns in the row insert.
    ''' </summary>
    Private bJae As Boolean
    'ROW END

    Private mLog As String

    ''' <summary>
    ''' True during the checking pass and False during the saving pass. SaveRecord branches on it:
    ''' in the first pass it logs problems and never creates invoices or rows, and in the second it
    ''' fails the row instead.
    ''' </summary>
    Private bFirstScan As Boolean

    ''' <summary>
    ''' Scratch text used to build each log line and, in ImportData, the collected message block.
    ''' </summary>
    Private mStr As String

    Private mUnitNodes As Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Set when the user cancels the duplicate-invoice prompt.
    ''' </summary>
    Private bNeedCancel As Boolean
    ''' <summary>
    ''' True while the rows belong to an invoice the user chose to skip. It is reset whenever a new
    ''' header key starts, so only that invoice's rows are dropped.
    ''' </summary>
    Private bSkipped As Boolean

    ''' <summary>
    ''' The user's last answer to the duplicate prompt. It is kept for the rest of the import, so
    ''' after "Add all" or "Skip all" no more prompts appear.
    ''' </summary>
    Private eAction As eActions

    Public Property IsNETPlugin() As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin
    Public Property Mode() As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' The host hands in its callback here before calling ImportData. Several calls below check it
    ''' for Nothing before use.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As Mellaria.SAF.SAFTypeLibNET.ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' The file mask the host offers for this import is read from the str52FileMask string resource
    ''' through SStr.
    ''' </summary>
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ISAFImportExportNET_ImportFileMask = SStr(safStrings.str52FileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' Gives the host access to the parameter set built in Class_Initialize and lets it replace
    ''' that set.
    ''' </summary>
    Private Property ISAFImportExportNET_Properties() As Mellaria.SAF.SAFParamsTypeLib.ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal RHS As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
            mProperties = RHS
        End Set
    End Property

    ''' <summary>
    ''' Runs from New. It stores NeedLicense as the bitwise Or of three server attribute flags and
    ''' replaces every code-to-ID cache with a new empty dictionary.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = CreateParams()
        ParamsValue(mProperties, New String() {"NeedLicense"}) = SAFTypeLibNET.SAFServerAttributeEnum.saAllowNonProtectedAccess Or SAFTypeLibNET.SAFServerAttributeEnum.saAllowProtectedAccess Or SAFTypeLibNET.SAFServerAttributeEnum.saAllowPrinting

        ' Each cache maps a code read from the file to its database ID. OrdinalIgnoreCase makes
        ' "ab" and "AB" share one entry. SaveRecord adds an entry only after a lookup returned a
        ' nonzero ID, and it checks ContainsKey first, so later rows with the same code skip the
        ' database.
        gCurIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gPartnerIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gTaxIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gArticleIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gDepartmentIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gAccountIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gTermPIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gPriceListIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKontoReg1IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKontoReg2IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKontoReg3IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKontoReg4IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKontoReg5IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKorrespReg1IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKorrespReg2IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKorrespReg3IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKorrespReg4IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gKorrespReg5IDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gStoreIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gWorkerIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gProjectIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' The parameterless constructor the COM host needs; it only runs the initialisation.
    ''' </summary>
    Public Sub New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Entry point the host calls with a connection and the chosen file. The labels at the end are
    ''' reached by falling through as well as by GoTo. That is why sErr is cleared before
    ''' ImportFiles_Err: otherwise a finished run would write the error file twice. The return value
    ''' is not assigned.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Dim bImported As Boolean
        Dim R As Integer
        Dim err_descr As String
        Dim vFileRows As String()
        Dim sRowMessage As String
        Dim sMessages As String
        Dim sErr As String = ""
        Dim j As Integer
        Dim OutputStream, ErrStream As StreamWriter
        Dim sp As SAFParamsTypeLib.ISAFParams

        sMessages = ""

        ' Until the report section, any runtime error jumps to ImportFiles_Err, which reports
        ' whatever sErr holds at that moment. sErr is reassigned before each phase, so the message
        ' names the phase that failed, and Err.Description is appended to it.
        On Error GoTo ImportFiles_Err

        mSAFConnect = SAFConnect
        ' With no connection the function returns at once: no message, no .err file and no rename.
        If mSAFConnect Is Nothing Then
            Exit Function
        End If

        ' The default unit is looked up with fallbacks: first SAFINDEX 'SAFTk', then Code 'tk',
        ' then Code '-'. The first query that returns a row supplies mDefaultIDGRUnit.
        Dim rsUnit As SAFTypeLibNET.ISAFObject = mSAFConnect.Parent.InitObject("Select ID from GRUnit where SAFINDEX='SAFTk'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
        If rsUnit.EOF Then
            rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='tk'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
        End If
        If rsUnit.EOF Then
            rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='-'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
        End If
        If rsUnit.EOF Then
            ' sErr is still empty at this point, so ImportFiles_Err writes no .err file and shows
            ' no second box. This message box is the only report, and the file is not renamed.
            mCallback.MsgBox(1, SStr(safStrings.str_ErrUnit), SAFTypeLibNET.SAFMsgBoxStyle.saExclamation, "", "", 0)
            GoTo ImportFiles_Err
        End If
        mDefaultIDGRUnit = rsUnit("ID")
        rsUnit = Nothing
        mSAFServer = mSAFConnect.Parent

        ' Until the header options are read, any failure, including a bad extension or an unknown
        ' letter in the name, reports the open-file text.
        sErr = SStr(safStrings.str_ErrOpenFile)

        ' Option Compare Text makes this comparison case-insensitive, so ".TXT" is accepted too.
        ' The reader uses Encoding.Default unless the file starts with a byte order mark, which
        ' then decides the encoding.
        If Right(FileName, 4) = ".txt" Then
            Dim sr As New StreamReader(FileName, System.Text.Encoding.Default, True)
            Dim src As String = sr.ReadToEnd
            sr.Close()
            ' Lines are split on CRLF only, so a file with bare LF line ends becomes one element.
            ' For "r1 CRLF r2 CRLF" there are three elements and j = 2; the empty last one is
            ' skipped by CheckRowData. A file without any CRLF gives j = 0 and is rejected, even
            ' if its one line is valid.
            vFileRows = Split(src, vbCrLf)
            j = UBound(vFileRows)
            If j = 0 Then
                GoTo ImportFiles_Err
            End If
        Else
            GoTo ImportFiles_Err
        End If
        ' Takes the second of the last 12 characters, i.e. the character 11 places before the end.
        ' Example: "C:\in\AM000001.txt" has last 12 characters "AM000001.txt", so the type is "M".
        ' The comparisons are case-insensitive, so "m" works as well.
        mImportType = Mid(Right(FileName, 12), 2, 1)
        If mImportType = "M" Then
            mDocName = "SDInvoice"
            bJae = False
        ElseIf mImportType = "O" Or mImportType = "J" Then
            mDocName = "PDInvoice"
            bJae = True
        Else
            GoTo ImportFiles_Err
        End If
        ' Both options are read per user and per document name, with 0 as the default, so a user
        ' without these options set stops at the check below.
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocSeries", 0, False)
        mExplanationLen = 100
        ' Overrides the preset 100 with the user option, which itself defaults to 100.
        mExplanationLen = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Import", "52TxtImport.ExplanationLength", 100, False)

        ' The message joins the translated document name and the translated reason, e.g. the
        ' document name followed by " - " and the doc-type-missing text.
        If mDocTypeID = 0 Then
            sErr = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense)
            GoTo ImportFiles_Err
        ElseIf mDocSeriesID = 0 Then
            sErr = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense)
            GoTo ImportFiles_Err
        End If
        If Not mCallback Is Nothing Then
            ' Each of the j + 1 lines is visited once per pass, so the gauge maximum is 2j + 2.
            ' For j = 9, ten lines give 20 steps. The gauge value is then reset before the first
            ' pass.
            mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyMax, "", j * 2 + 2)
            mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyValue, "", Nothing)
        End If

        ' From here on, a runtime error in either pass is reported with the data-error text plus
        ' Err.Description.
        sErr = SStr(safStrings.str_ErrDataError)

        ' Starts the checking pass. mLogCol is rebuilt as a case-insensitive set, so a code
        ' missing on a hundred rows is logged once. HashSet.Add returns False for a repeat instead
        ' of raising.
        bFirstScan = True
        mLogCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Do
            For R = 0 To j
                ' Only trailing blanks are cut, so an empty partner field keeps the fixed columns
                ' in place.
                mFileRow = RTrim(vFileRows(R))

                ' CheckRowData returns "IncorrectInvoice" for empty lines and for runtime errors
                ' in its checks; such lines are skipped without any message. An empty result means
                ' the line is valid and goes to SaveRecord. Any other text is a validation message
                ' and is reported in the second pass.
                sRowMessage = CheckRowData()
                If sRowMessage <> "IncorrectInvoice" Then
                    If sRowMessage = "" Then
                        sRowMessage = SaveRecord()
                        ' A cancel at the duplicate prompt goes straight to the report. bImported
                        ' stays False there, so the file keeps its name.
                        If sRowMessage = "Canceled" Then
                            sMessages &= vbCrLf & SStr(safStrings.str_Canceled)
                            GoTo ImportFiles_Log
                        End If
                    End If

                    If Not bFirstScan Then
                        ' Only the second pass adds per-row lines; first-pass problems reach the
                        ' report through mLogCol. The message is padded to 40 characters. "OK!" (3
                        ' characters) gets 37 spaces, while a message of 40 characters or more
                        ' gets one. The row number is 1-based.
                        sMessages = If(Trim(sMessages) = "", "", sMessages & vbCrLf) & SStr(safStrings.str_row) & (R + 1) & " " & sRowMessage & New String(" "c, 40 - If(Len(sRowMessage) < 40, Len(sRowMessage), 39)) & " Doc no: " & mDocNo & "   Date: " & mDocDate
                    End If
                End If

                If Not mCallback Is Nothing Then
                    ' The gauge returns False when the user stops it. The jump to ImportFiles_Err2
                    ' skips both the report and the rename.
                    If Not mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyValue, "", Nothing) Then GoTo ImportFiles_Err2
                End If
            Next

            ' Runs after each full pass over the lines; only the first pass collects problems
            ' here.
            mStr = ""
            If bFirstScan Then
                For Each mLog In mLogCol
                    ' Only entries that start with the add-failed or missing texts count as
                    ' problems. Entries for added records stay in mLogCol for the final report.
                    If Left(mLog, Len(SStr(safStrings.str_ErrAdd))) = SStr(safStrings.str_ErrAdd) Or Left(mLog, Len(SStr(safStrings.str_ErrMissing))) = SStr(safStrings.str_ErrMissing) Then
                        mStr &= vbCrLf & mLog
                    End If
                Next
                If mStr <> "" Then
                    sMessages = mStr & vbCrLf & sMessages
                    ' The default button is No. Yes starts the second pass. No goes to the report
                    ' with bFirstScan still True: the .err file is written, the messages form is
                    ' not shown and the file is not renamed.
                    If mCallback.MsgBox(1, SStr(safStrings.str_ErrLogQuestion) & vbCrLf & mStr, SAFTypeLibNET.SAFMsgBoxStyle.safYesNo Or SAFTypeLibNET.SAFMsgBoxStyle.safExclamation Or SAFTypeLibNET.SAFMsgBoxStyle.safDefaultButton2, "", "", 0) = SAFTypeLibNET.SAFMsgBoxResult.safYES Then
                        bFirstScan = False
                        Continue Do
                    Else
                        GoTo ImportFiles_Log
                    End If
                Else
                    ' No problems were logged, so the Do loop runs again as the saving pass
                    ' without asking.
                    bFirstScan = False
                End If
            Else
                ' The saving pass is done.
                Exit Do
            End If
        Loop
        ' SaveRecord finalizes an invoice only when the next header starts, so the last invoice of
        ' the file gets its AfterUpdate here. After a full For loop R is j + 1.
        If Not bFirstScan Then
            If R >= j And (Not mInvoice Is Nothing) Then
                If Not (mInvoice.EOF Or mInvoice.BOF) Then
                    ' The invoice ID goes in under the path ID/1, the same shape SaveRecord uses
                    ' when it closes an invoice as a new header starts.
                    sp = mSAFConnect.Parent.newISAFParams
                    ParamsValue(sp, New String() {"ID", "1"}) = mInvoice("ID")
                    mInvoice.Execute("AfterUpdate", sp, 0)
                    sp = Nothing
                    mInvoice = Nothing
                End If
            End If

        End If

        ' Reached only when both passes have finished. It is the condition, together with the
        ' extension check, for renaming the input file.
        bImported = True

' Reached by falling through, by a cancel, or by No at the problem prompt. Entries for added
' records are put in front, so the report lists what the import created first, then the logged
' problems, then the per-row lines.
ImportFiles_Log:
        mStr = ""

        For Each mLog In mLogCol
            If Left(mLog, Len(SStr(safStrings.str_Added))) = SStr(safStrings.str_Added) Then
                mStr &= vbCrLf & mLog
            End If
        Next
        If mStr <> "" Then
            ' Drops the CRLF that came before the first collected entry.
            If Left(mStr, 2) = vbCrLf Then mStr = Mid(mStr, 3)
            sMessages = mStr & vbCrLf & sMessages
        End If
        sErr = sMessages
        ' On a fall-through there is no pending error, so err_descr is empty. Resume Next keeps a
        ' failure while writing the report from jumping back into these labels.
        err_descr = Err.Description
        On Error Resume Next

        ' The message text is empty only when no line produced a row message and nothing was
        ' logged, for example when every line was empty.
        If Trim(sMessages) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyText, " ", Nothing)
                mCallback.MsgBox(124, SStr(safStrings.str_ErrNoCorrectRows), SAFTypeLibNET.SAFMsgBoxStyle.safOKOnly, "", "", 0)
            End If
        Else

            ' Builds the error file name by swapping the last three characters: "AM000001.txt"
            ' becomes "AM000001.err". A StreamWriter opened this way overwrites any earlier file
            ' of that name.
            OutputStream = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")

            OutputStream.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & err_descr)

            OutputStream.Close()

            ' The messages form appears only after the saving pass. After a No at the problem
            ' prompt the .err file is the only report.
            If Not mCallback Is Nothing And Not bFirstScan Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyText, " ", Nothing)
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safGAUGETERMINATED, "", Nothing)

                Dim f As New SAFCompNET.frmImpMessagesBase
                f.Messages = sMessages
                f.ShowDialog()
                f.Dispose()
                f = Nothing
            End If
        End If

        ' Cleared so that ImportFiles_Err, reached next by falling through, writes nothing more.
        sErr = ""

' Reached by GoTo with sErr naming the failed phase, or by falling through with sErr empty, in
' which case nothing is written or shown.
ImportFiles_Err:
        err_descr = Err.Description
        On Error Resume Next
        If sErr <> "" Then
            ErrStream = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")

            ErrStream.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & err_descr)

            ErrStream.Close()

            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyText, " ", Nothing)
                mCallback.MsgBox(124, sErr & vbCrLf & err_descr, SAFTypeLibNET.SAFMsgBoxStyle.saExclamation, "", "", 0)
            End If
        End If

' Common exit for every path, including a cancel from the gauge.
ImportFiles_Err2:
        On Error Resume Next
        sp = Nothing
        If Not Right(FileName, 4) = ".old" And bImported Then
            ' "AM000001.txt" becomes "AM000001.txt.old". The new name no longer ends in .txt, so
            ' passing it to ImportData again is rejected before any line is read.
            Rename(FileName, FileName & ".old")
        End If
    End Function

    ''' <summary>
    ''' Parses mFileRow into the m* fields. It returns "" for a valid line, a validation message, or
    ''' "IncorrectInvoice". Every field is reset first so nothing carries over from the previous
    ''' line; a field whose conversion fails under Resume Next keeps its reset value. The currency
    ''' default needs mSAFConnect, so ImportData must set it before the first call.
    ''' </summary>
    Private Function CheckRowData() As String
        CheckRowData = ""


        mPartner = ""
        mPartnerName = ""
        mPayer = ""
        mPayerName = ""
        mWorker = ""
        mProject = ""
        mProjectName = ""
        mDocDate = Date.FromOADate(0)
        mDealDate = Date.FromOADate(0)
        mAccount = ""
        mAccountName = ""
        mTax = ""
        mTaxAmount = 0
        mDocNo = ""
        mTermPayment = ""
        mPromptDate = Date.FromOADate(0)
        mPenaltyPercent = 0
        mPriceList = ""
        mPriceCut = 0
        mCurrency = ""
        mRate = 0
        mDescription = ""
        mDepartment = ""
        mDepartmentName = ""
        mStore = ""
        mKontoReg1 = ""
        mKontoReg2 = ""
        mKontoReg3 = ""
        mKontoReg4 = ""
        mKontoReg5 = ""
        mKorrespReg1 = ""
        mKorrespReg2 = ""
        mKorrespReg3 = ""
        mKorrespReg4 = ""
        mKorrespReg5 = ""
        mAmount = Nothing
        mArticle = ""
        mArticleName = ""
        mRTax = ""
        mRTaxAmount = 0
        mRAccount = ""
        mRAccountName = ""
        mQuantity = 0
        mRDepartment = ""
        mRDepartmentName = ""
        mRWorker = ""
        mRStore = ""
        mRProject = ""
        mRProjectName = ""
        mRKontoReg1 = ""
        mRKontoReg2 = ""
        mRKontoReg3 = ""
        mRKontoReg4 = ""
        mRKontoReg5 = ""
        mRKorrespReg1 = ""
        mRKorrespReg2 = ""
        mRKorrespReg3 = ""
        mRKorrespReg4 = ""
        mRKorrespReg5 = ""
        mRRetailAmount = ""
        mRRetailTax = ""
        mRRetailTaxAmount = ""
        mSisKuup = Date.FromOADate(0)
        mSTLLipp = ""
        mTellimLipp = ""

        On Error GoTo IncorrectInvoice

        ' A line that is empty after RTrim, such as the piece after the final CRLF, is dropped
        ' without a message.
        If mFileRow = "" Then
            GoTo IncorrectInvoice
        End If

        ' While the fields are cut, errors are ignored. Mid past the end of the line returns "",
        ' so short lines give empty fields instead of errors, and a number that will not convert
        ' stays 0.
        On Error Resume Next

        ' Columns are 1-based: 1–4 partner, 5–12 deal date, 13–20 mSisKuup, 21–28 document date,
        ' 29 mSTLLipp, 30–33 account, 34 tax, 35–45 tax amount, 46–51 document number, 52–56
        ' payment term, 57–64 prompt date, 65–70 penalty percent, 71–80 price list, 81
        ' mTellimLipp, 82–86 price cut, 87–89 currency, 90–98 rate, 99–109 amount, 110–115
        ' article, 116–119 row account, 120–123 row department, 140–150 retail amount, 151 row
        ' tax, 152 retail tax, 153–162 quantity, 163 onward description.
        mPartner = FieldToText(Mid(mFileRow, 1, 4))
        ' The file carries no names, so the partner, payer, account, article and department names
        ' are set to their codes, and the payer is the partner.
        mPartnerName = mPartner
        mPayer = mPartner
        mPayerName = mPartnerName
        ' Dates are parsed in the current culture. An unparseable date gets the zero date instead
        ' of raising.
        mDealDate = If(IsDate(Mid(mFileRow, 5, 8)), CDate(Mid(mFileRow, 5, 8)), Date.FromOADate(0))
        mSisKuup = If(IsDate(Mid(mFileRow, 13, 8)), CDate(Mid(mFileRow, 13, 8)), Date.FromOADate(0))
        mDocDate = If(IsDate(Mid(mFileRow, 21, 8)), CDate(Mid(mFileRow, 21, 8)), Date.FromOADate(0))
        mSTLLipp = FieldToText(Mid(mFileRow, 29, 1))
        mAccount = FieldToText(Mid(mFileRow, 30, 4))
        mAccountName = mAccount
        mTax = FieldToText(Mid(mFileRow, 34, 1))
        ' Dots become commas before the implicit conversion, which follows the current culture.
        ' "123.45" becomes "123,45", which reads as 123.45 where the comma is the decimal
        ' separator.
        mTaxAmount = Replace(Mid(mFileRow, 35, 11), ".", ",", 1, -1, vbTextCompare)

        mDocNo = FieldToText(Mid(mFileRow, 46, 6))
        mTermPayment = FieldToText(Mid(mFileRow, 52, 5))
        mPromptDate = If(IsDate(Mid(mFileRow, 57, 8)), CDate(Mid(mFileRow, 57, 8)), Date.FromOADate(0))
        mPenaltyPercent = Replace(Mid(mFileRow, 65, 6), ".", ",", 1, -1, vbTextCompare)
        mPriceList = FieldToText(Mid(mFileRow, 71, 10))
        mTellimLipp = FieldToText(Mid(mFileRow, 81, 1))
        mPriceCut = Replace(Mid(mFileRow, 82, 5), ".", ",", 1, -1, vbTextCompare)
        mCurrency = FieldToText(Mid(mFileRow, 87, 3))
        mRate = Replace(Mid(mFileRow, 90, 9), ".", ",", 1, -1, vbTextCompare)
        mAmount = Replace(Mid(mFileRow, 99, 11), ".", ",", 1, -1, vbTextCompare)
        mArticle = FieldToText(Mid(mFileRow, 110, 6))
        mRAccount = FieldToText(Mid(mFileRow, 116, 4))
        mRDepartment = FieldToText(Mid(mFileRow, 120, 4))
        ' The round trip through CDbl normalises the text of the number. A blank field fails CDbl
        ' and leaves the value at "", which holds no number.
        mRRetailAmount = CStr(CDbl(Replace(Mid(mFileRow, 140, 11), ".", ",", 1, -1, vbTextCompare)))
        mRTax = FieldToText(Mid(mFileRow, 151, 1))

        mRRetailTax = FieldToText(Mid(mFileRow, 152, 1))
        mQuantity = Replace(Mid(mFileRow, 153, 10), ".", ",", 1, -1, vbTextCompare)
        ' With the default length of 100, the description covers columns 163 to 262; a shorter
        ' line gives whatever is there.
        mDescription = FieldToText(Mid(mFileRow, 163, mExplanationLen))
        mArticleName = mArticle
        mRDepartmentName = mRDepartment
        mRAccountName = mRAccount

        ' From here a runtime error makes the line "IncorrectInvoice", which is skipped without a
        ' message.
        On Error GoTo IncorrectInvoice
        ' Each date stands in for the other. A line with only a document date gets it as the deal
        ' date too, and the reverse. When both are missing the document date stays zero and fails
        ' the check below.
        If CLng(mDealDate.ToOADate) = 0 Then
            mDealDate = mDocDate
        ElseIf CLng(mDocDate.ToOADate) = 0 Then
            mDocDate = mDealDate
        End If
        ' The price-list text is matched without regard to case. "Hinnakiri" and "Hinnakirjast"
        ' become "Hind1", "Laohinnast" and "Tagastamine" become empty, and any other value X
        ' becomes "Hind_X", e.g. "A" gives "Hind_A". The empty branch keeps "" from turning into
        ' "Hind_".
        If mPriceList = "Hinnakiri" Or mPriceList = "Hinnakirjast" Then
            mPriceList = "Hind1"
        ElseIf mPriceList = "Laohinnast" Or mPriceList = "Tagastamine" Then
            mPriceList = ""
        ElseIf mPriceList = "" Then

        Else
            mPriceList = "Hind_" & mPriceList
        End If
        If mCurrency = "" Then
            ' A blank currency becomes the base currency code for the document date, so the header
            ' key and the currency cache always hold a real code.
            mCurrency = BaseCurrencyCode(mSAFConnect, mDocDate)
        End If
        If mRate = 0 Then
        End If
        ' A term of "0" means no payment term, so no term lookup happens for it.
        If mTermPayment = "0" Then
            mTermPayment = ""
        End If

        ' The checks run in this order and the first failure is the message. A line needs at least
        ' one of amount and quantity to be nonzero; 0 and 0 fails.
        If CLng(mDocDate.ToOADate) = 0 Then
            CheckRowData = SStr(safStrings.str_ErrDocDate)
            Exit Function
        ElseIf mDocNo = "" Then
            CheckRowData = SStr(safStrings.str_ErrDocNoEmpty)
            Exit Function
        ElseIf mPartner = "" Then
            CheckRowData = SStr(safStrings.str_ErrPartnerCode)
            Exit Function
        ElseIf mArticle = "" Then
            CheckRowData = SStr(safStrings.str_ErrArticleCode)
            Exit Function

        ElseIf mAmount = 0 And mQuantity = 0 Then
            CheckRowData = SStr(safStrings.str_ErrQuantityAmountIsEmpty)
            Exit Function
        End If
        Exit Function
IncorrectInvoice:
        CheckRowData = "IncorrectInvoice"
    End Function

    ''' <summary>
    ''' Handles one valid line. When the header key changes, it resolves the header codes, adds
    ''' companies as needed and, in the second pass, creates the invoice. Every line then resolves
    ''' its row codes and, in the second pass, inserts the row. It returns "OK!", "FirstScanOK!",
    ''' the skipped text, "Canceled", or an error text that ImportData shows as the row message.
    ''' </summary>
    Private Function SaveRecord() As String
        Dim bOK As Boolean
        Dim sSQL As String
        Dim sP As SAFParamsTypeLib.ISAFParams
        Dim spUpdate As SAFParamsTypeLib.ISAFParams
        Dim IDGRArticle, IDGRDepartment, IDGRTax, IDBRAccount, IDGRTermPayment As Integer
        Dim IDGRPriceList, IDDRStore, IDGRProject, IDWorker, IDGARegister1 As Integer
        Dim IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1 As Integer
        Dim IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 As Integer
        Dim IDGRRetailTax As Integer
        Dim DuplicatesWhere As String
        Dim IDGRCurrency As Integer
        Dim CompanyName, sCodeSuffix As String
        Dim IDPartner, IDCompany, IDPartnerBAcc, IDGRUnit As Integer
        Dim BaseUnit As Double
        Dim sRetailCols, sRetailValues As String
        Dim CRS As SAFTypeLibNET.ISAFObject = Nothing

        CompanyName = ""
        Dim PartnerName As String = ""
        Dim extCompanyAddr As String
        Dim extPartnerAddr As String

        extCompanyAddr = ""
        extPartnerAddr = ""
        sRetailCols = ""
        sRetailValues = ""
        sCodeSuffix = ""

        ' The header key. Under Option Compare Text the comparison ignores case. Price list, price
        ' cut, prompt date and penalty are not part of the key, so a row that differs only in
        ' those fields joins the previous invoice, which keeps the first row's values.
        Dim NewDoc As String = mPartner & mPartnerName & mDocDate & mSisKuup & mDealDate & mAccount & mAccountName & mTax & mTaxAmount & mDocNo & mTermPayment & mCurrency & mRate & mSTLLipp & mPayer & mPayerName & mStore & mDepartment & mDepartmentName & mProject & mProjectName & mWorker & mKontoReg1 & mKontoReg2 & mKontoReg3 & mKontoReg4 & mKontoReg5 & mKorrespReg1 & mKorrespReg2 & mKorrespReg3 & mKorrespReg4 & mKorrespReg5
        If mLastDocStr <> NewDoc Then
            bSkipped = False
            ' In the second pass a new key closes the previous invoice by running its AfterUpdate
            ' before the next header is built.
            If Not bFirstScan Then
                If mLastDocStr <> "" And Not mInvoice Is Nothing Then
                    If Not (mInvoice.EOF Or mInvoice.BOF) Then
                        spUpdate = mSAFConnect.Parent.newISAFParams
                        ParamsValue(spUpdate, New String() {"ID", "1"}) = mInvoice("ID")
                        mInvoice.Execute("AfterUpdate", spUpdate, 0)
                        spUpdate = Nothing
                        mInvoice = Nothing
                    End If
                End If
            End If

            On Error Resume Next
            ' Cached IDs are used first; a code not in its cache leaves the local ID at 0, which
            ' triggers a database lookup below.
            If gCurIDColl.ContainsKey(mCurrency) Then
                IDGRCurrency = gCurIDColl.Item(mCurrency)
            End If
            If mTax <> "" AndAlso gTaxIDColl.ContainsKey(mTax) Then
                IDGRTax = gTaxIDColl.Item(mTax)
            End If
            If mAccount <> "" AndAlso gAccountIDColl.ContainsKey(mAccount) Then
                IDBRAccount = gAccountIDColl.Item(mAccount)
            End If
            If mTermPayment <> "" AndAlso gTermPIDColl.ContainsKey(mTermPayment) Then
                IDGRTermPayment = gTermPIDColl.Item(mTermPayment)
            End If
            If mPriceList <> "" AndAlso gPriceListIDColl.ContainsKey(mPriceList) Then
                IDGRPriceList = gPriceListIDColl.Item(mPriceList)
            End If
            If mStore <> "" AndAlso gStoreIDColl.ContainsKey(mStore) Then
                IDDRStore = gStoreIDColl.Item(mStore)
            End If
            If mProject <> "" AndAlso gProjectIDColl.ContainsKey(mProject) Then
                IDGRProject = gProjectIDColl.Item(mProject)
            End If

            If mDepartment <> "" AndAlso gDepartmentIDColl.ContainsKey(mDepartment) Then
                IDGRDepartment = gDepartmentIDColl.Item(mDepartment)
            End If
            If mWorker <> "" AndAlso gWorkerIDColl.ContainsKey(mWorker) Then
                IDWorker = gWorkerIDColl.Item(mWorker)
            End If

            If mKontoReg1 <> "" AndAlso gKontoReg1IDColl.ContainsKey(mKontoReg1) Then
                IDGARegister1 = gKontoReg1IDColl.Item(mKontoReg1)
            End If
            If mKontoReg2 <> "" AndAlso gKontoReg2IDColl.ContainsKey(mKontoReg2) Then
                IDGARegister2 = gKontoReg2IDColl.Item(mKontoReg2)
            End If
            If mKontoReg3 <> "" AndAlso gKontoReg3IDColl.ContainsKey(mKontoReg3) Then
                IDGARegister3 = gKontoReg3IDColl.Item(mKontoReg3)
            End If
            If mKontoReg4 <> "" AndAlso gKontoReg4IDColl.ContainsKey(mKontoReg4) Then
                IDGARegister4 = gKontoReg4IDColl.Item(mKontoReg4)
            End If
            If mKontoReg5 <> "" AndAlso gKontoReg5IDColl.ContainsKey(mKontoReg5) Then
                IDGARegister5 = gKontoReg5IDColl.Item(mKontoReg5)
            End If

            If mKorrespReg1 <> "" AndAlso gKorrespReg1IDColl.ContainsKey(mKorrespReg1) Then
                IDGBRegister1 = gKorrespReg1IDColl.Item(mKorrespReg1)
            End If
            If mKorrespReg2 <> "" AndAlso gKorrespReg2IDColl.ContainsKey(mKorrespReg2) Then
                IDGBRegister2 = gKorrespReg2IDColl.Item(mKorrespReg2)
            End If
            If mKorrespReg3 <> "" AndAlso gKorrespReg3IDColl.ContainsKey(mKorrespReg3) Then
                IDGBRegister3 = gKorrespReg3IDColl.Item(mKorrespReg3)
            End If
            If mKorrespReg4 <> "" AndAlso gKorrespReg4IDColl.ContainsKey(mKorrespReg4) Then
                IDGBRegister4 = gKorrespReg4IDColl.Item(mKorrespReg4)
            End If
            If mKorrespReg5 <> "" AndAlso gKorrespReg5IDColl.ContainsKey(mKorrespReg5) Then
                IDGBRegister5 = gKorrespReg5IDColl.Item(mKorrespReg5)
            End If
            On Error Resume Next

            ' A zero from GetRegisterID means not found. In the first pass a missing-code entry is
            ' logged and work continues; in the second pass the row fails here. The same pattern
            ' repeats below: calls with True as the fourth argument log the missing text, calls
            ' with False log the add-failed text, and any ID found is cached.
            If IDGRCurrency = 0 Then
                IDGRCurrency = GetRegisterID("GRCurrency", mCurrency, "", True, "")
                If IDGRCurrency = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRCurrency", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mCurrency
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRCurrency", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mCurrency
                        GoTo CleanUp
                    End If
                Else
                    gCurIDColl.Add(mCurrency, IDGRCurrency)
                End If

            End If

            ' The partner code is matched against ExportCode, then Code, then DXCode. Single
            ' quotes are doubled so the code stays inside the SQL literal.
            CRS = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE ExportCode='" & Replace(mPartner, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)

            If CRS.EOF Then
                CRS = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE Code='" & Replace(mPartner, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)

                If CRS.EOF Then
                    CRS = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE DXCode='" & Replace(mPartner, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
                    If CRS.EOF Then
InsertCompany:
                        ' The "0=1" filter opens an empty recordset only to call AddNew. This
                        ' insert also runs in the first pass, so companies are created even if the
                        ' user later answers No.
                        CRS = mSAFConnect.Parent.InitObject("GRCompany", "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
                        With CRS
                            .AddNew()
                            .Field("code") = mPartner & sCodeSuffix
                            .Field("ExportCode") = mPartner
                            .Field("Name") = mPartnerName
                            .Update()
                            If .IsValid Then
                                mStr = SStr(safStrings.str_Added) & " " & mSAFConnect.Parent.Translate("GRCompany", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPartner & sCodeSuffix
                                mLogCol.Add(mStr)
                                IDCompany = .Field("ID")
                                CompanyName = mPartnerName
                            Else
                                CRS = Nothing
                                If bFirstScan Then
                                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPartner & sCodeSuffix
                                    mLogCol.Add(mStr)
                                Else
                                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPartner & sCodeSuffix
                                    GoTo CleanUp
                                End If

                            End If
                        End With
                    Else
                        ' A company found by DXCode or Code whose ExportCode is empty gets the
                        ' partner code stamped in and is then used. One that has a different
                        ' ExportCode is left alone, and a new company is added with the suffix.
                        ' Example: partner "A001" matches a Code whose ExportCode is "X9", so
                        ' "A001_PDImport" is added with ExportCode "A001" and is found directly
                        ' next time.
                        If Convert.ToString(CRS.Field("ExportCode")) = "" Then
                            CRS.Field("ExportCode") = mPartner
                            CRS.Update()
                            GoTo ReadCompany
                        Else
                            sCodeSuffix = "_PDImport"
                            GoTo InsertCompany
                        End If
                    End If
                Else
                    If Convert.ToString(CRS.Field("ExportCode")) = "" Then
                        CRS.Field("ExportCode") = mPartner
                        CRS.Update()
                        GoTo ReadCompany
                    Else
                        sCodeSuffix = "_PDImport"
                        GoTo InsertCompany
                    End If
                End If
            Else
ReadCompany:
                With CRS
                    IDCompany = .Field("ID")
                    CompanyName = Convert.ToString(.Field("Name"))
                    extCompanyAddr = Convert.ToString(.Field("LocationAddr"))
                End With
            End If
            CRS = Nothing
            ' The suffix is reset so the payer search below does not inherit it.
            sCodeSuffix = ""

            ' Same three-step search and insert as for the company. CheckRowData makes the payer
            ' equal to the partner, so this usually finds the company resolved just above. Its ID
            ' becomes IDPartner on the invoice.
            CRS = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr,ExportCode, SYS_FLAGS FROM GRCompany WHERE ExportCode='" & Replace(mPayer, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)

            If CRS.EOF Then
                CRS = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE Code='" & Replace(mPayer, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)

                If CRS.EOF Then
                    CRS = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr, ExportCode, SYS_FLAGS FROM GRCompany WHERE DXCode='" & Replace(mPayer, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
                    If CRS.EOF Then
InsertPayer:
                        CRS = mSAFConnect.Parent.InitObject("GRCompany", "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
                        With CRS
                            .AddNew()
                            .Field("code") = mPayer & sCodeSuffix
                            .Field("ExportCode") = mPayer
                            .Field("Name") = mPayerName
                            .Update()
                            If .IsValid Then
                                mStr = SStr(safStrings.str_Added) & " " & mSAFConnect.Parent.Translate("GRCompany", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPayer & sCodeSuffix
                                mLogCol.Add(mStr)
                                IDPartner = .Field("ID")
                                PartnerName = mPayerName
                            Else
                                CRS = Nothing
                                If bFirstScan Then
                                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPayer & sCodeSuffix
                                    mLogCol.Add(mStr)
                                Else
                                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRCompany", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPayer & sCodeSuffix
                                    GoTo CleanUp
                                End If

                            End If
                        End With
                    Else
                        If Convert.ToString(CRS.Field("ExportCode")) = "" Then
                            CRS.Field("ExportCode") = mPayer
                            CRS.Update()
                            GoTo ReadPayer
                        Else
                            sCodeSuffix = "_PDImport"
                            GoTo InsertPayer
                        End If
                    End If
                Else
                    If Convert.ToString(CRS.Field("ExportCode")) = "" Then
                        CRS.Field("ExportCode") = mPayer
                        CRS.Update()
                        GoTo ReadPayer
                    Else
                        sCodeSuffix = "_PDImport"
                        GoTo InsertPayer
                    End If
                End If
            Else
ReadPayer:
                With CRS
                    IDPartner = .Field("ID")
                    PartnerName = Convert.ToString(.Field("Name"))
                    extPartnerAddr = Convert.ToString(.Field("LocationAddr"))
                End With
            End If
            CRS = Nothing
            sCodeSuffix = ""

            ' The payer's default bank account is preferred, then any of its accounts. With none,
            ' IDPartnerBAcc stays 0.
            CRS = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE IsDefault <> 0 AND IDGRCompany = " & IDPartner, "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)

            If CRS.EOF Then
                CRS = Nothing
                CRS = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE IDGRCompany = " & IDPartner, "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
            End If

            If Not CRS.EOF Then
                IDPartnerBAcc = CRS.Field("ID")
            Else
                IDPartnerBAcc = 0
            End If

            CRS = Nothing

            ' Not binds tighter than And here, so this reads as IDGRTax = 0 And mTax <> "": a
            ' blank tax code is never looked up and leaves the ID at 0.
            If Not IDGRTax <> 0 And mTax <> "" Then
                IDGRTax = GetRegisterID("GRTax", mTax, "ExportCode", True, "")
                If IDGRTax = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mTax
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mTax
                        GoTo CleanUp
                    End If

                Else
                    gTaxIDColl.Add(mTax, IDGRTax)
                End If
            End If

            If Not IDBRAccount <> 0 And mAccount <> "" Then
                IDBRAccount = GetRegisterID("BRAccount", mAccount, "ExportCode", True, mAccountName)
                If IDBRAccount = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mAccount
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mAccount
                        GoTo CleanUp
                    End If
                Else
                    gAccountIDColl.Add(mAccount, IDBRAccount)
                End If
            End If

            If Not IDGRTermPayment <> 0 And mTermPayment <> "" Then
                IDGRTermPayment = GetRegisterID("GRTermPayment", mTermPayment, "ExportCode", True, "")
                If IDGRTermPayment = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTermPayment", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mTermPayment
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTermPayment", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mTermPayment
                        GoTo CleanUp
                    End If
                Else
                    gTermPIDColl.Add(mTermPayment, IDGRTermPayment)
                End If
            End If

            If Not IDGRPriceList <> 0 And mPriceList <> "" Then
                IDGRPriceList = GetRegisterID("GRPriceList", mPriceList, "", True, "")
                If IDGRPriceList = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRPriceList", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPriceList
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRPriceList", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mPriceList
                        GoTo CleanUp
                    End If
                Else
                    gPriceListIDColl.Add(mPriceList, IDGRPriceList)
                End If
            End If

            If Not IDDRStore <> 0 And mStore <> "" Then
                IDDRStore = GetRegisterID("DRStore", mStore, "", False, "")
                If IDDRStore = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mStore
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mStore
                        GoTo CleanUp
                    End If
                Else
                    gStoreIDColl.Add(mStore, IDDRStore)
                End If
            End If

            If Not IDWorker <> 0 And mWorker <> "" Then
                IDWorker = GetRegisterID("EREMPLOYEE", mWorker, "ExportCode", True, "")
                If IDWorker = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mWorker
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mWorker
                        GoTo CleanUp
                    End If
                Else
                    gWorkerIDColl.Add(mWorker, IDWorker)
                End If
            End If

            If Not IDGRProject <> 0 And mProject <> "" Then
                IDGRProject = GetRegisterID("GRProject", mProject, "ExportCode", False, mProjectName)
                If IDGRProject = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mProject
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mProject
                        GoTo CleanUp
                    End If
                Else
                    gProjectIDColl.Add(mProject, IDGRProject)
                End If
            End If

            If Not IDGRDepartment <> 0 And mDepartment <> "" Then
                IDGRDepartment = GetRegisterID("GRDepartment", mDepartment, "ExportCode", False, mDepartmentName)
                If IDGRDepartment = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mDepartment
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mDepartment
                        GoTo CleanUp
                    End If
                Else
                    gDepartmentIDColl.Add(mDepartment, IDGRDepartment)
                End If
            End If

            If Not IDGARegister1 <> 0 And mKontoReg1 <> "" Then
                IDGARegister1 = GetRegisterID("GARegister1", mKontoReg1, "ExportCode", False, "")
                If IDGARegister1 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg1
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg1
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg1IDColl.Add(mKontoReg1, IDGARegister1)
                End If
            End If

            If Not IDGARegister2 <> 0 And mKontoReg2 <> "" Then
                IDGARegister2 = GetRegisterID("GARegister2", mKontoReg2, "ExportCode", False, "")
                If IDGARegister2 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg2
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg2
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg2IDColl.Add(mKontoReg2, IDGARegister2)
                End If
            End If

            If Not IDGARegister3 <> 0 And mKontoReg3 <> "" Then
                IDGARegister3 = GetRegisterID("GARegister3", mKontoReg3, "ExportCode", False, "")
                If IDGARegister3 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg3
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg3
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg3IDColl.Add(mKontoReg3, IDGARegister3)
                End If
            End If

            If Not IDGARegister4 <> 0 And mKontoReg4 <> "" Then
                IDGARegister4 = GetRegisterID("GARegister4", mKontoReg4, "ExportCode", False, "")
                If IDGARegister4 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg4
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg4
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg4IDColl.Add(mKontoReg4, IDGARegister4)
                End If
            End If

            If Not IDGARegister5 <> 0 And mKontoReg5 <> "" Then
                IDGARegister5 = GetRegisterID("GARegister5", mKontoReg5, "ExportCode", False, "")
                If IDGARegister5 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg5
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKontoReg5
                        GoTo CleanUp
                    End If
                Else
                    gKontoReg5IDColl.Add(mKontoReg5, IDGARegister5)
                End If
            End If
            If Not IDGBRegister1 <> 0 And mKorrespReg1 <> "" Then
                IDGBRegister1 = GetRegisterID("GBRegister1", mKorrespReg1, "ExportCode", False, "")
                If IDGBRegister1 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg1
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg1
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg1IDColl.Add(mKorrespReg1, IDGBRegister1)
                End If
            End If

            If Not IDGBRegister2 <> 0 And mKorrespReg2 <> "" Then
                IDGBRegister2 = GetRegisterID("GBRegister2", mKorrespReg2, "ExportCode", False, "")
                If IDGBRegister2 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg2
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg2
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg2IDColl.Add(mKorrespReg2, IDGBRegister2)
                End If
            End If

            If Not IDGBRegister3 <> 0 And mKorrespReg3 <> "" Then
                IDGBRegister3 = GetRegisterID("GBRegister3", mKorrespReg3, "ExportCode", False, "")
                If IDGBRegister3 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg3
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg3
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg3IDColl.Add(mKorrespReg3, IDGBRegister3)
                End If
            End If

            If Not IDGBRegister4 <> 0 And mKorrespReg4 <> "" Then
                IDGBRegister4 = GetRegisterID("GBRegister4", mKorrespReg4, "ExportCode", False, "")
                If IDGBRegister4 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg4
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg4
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg4IDColl.Add(mKorrespReg4, IDGBRegister4)
                End If
            End If

            If Not IDGBRegister5 <> 0 And mKorrespReg5 <> "" Then
                IDGBRegister5 = GetRegisterID("GBRegister5", mKorrespReg5, "ExportCode", False, "")
                If IDGBRegister5 = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg5
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mKorrespReg5
                        GoTo CleanUp
                    End If
                Else
                    gKorrespReg5IDColl.Add(mKorrespReg5, IDGBRegister5)
                End If
            End If

            ' Only when a term is known and the file gave neither a prompt date nor a penalty are
            ' both handed to VTermPayment together with the document date.
            If IDGRTermPayment <> 0 And CLng(mPromptDate.ToOADate) = 0 And mPenaltyPercent = 0 Then
                VTermPayment(IDGRTermPayment, mDocDate, mPromptDate, mPenaltyPercent)
            End If
            ' The key is stored only in the second pass. In the first pass mLastDocStr stays
            ' empty, so every line goes through the header part and all its codes are checked;
            ' cache hits keep that cheap.
            If Not bFirstScan Then
                mLastDocStr = mPartner & mPartnerName & mDocDate & mSisKuup & mDealDate & mAccount & mAccountName & mTax & mTaxAmount & mDocNo & mTermPayment & mCurrency & mRate & mSTLLipp & mPayer & mPayerName & mStore & mDepartment & mDepartmentName & mProject & mProjectName & mWorker & mKontoReg1 & mKontoReg2 & mKontoReg3 & mKontoReg4 & mKontoReg5 & mKorrespReg1 & mKorrespReg2 & mKorrespReg3 & mKorrespReg4 & mKorrespReg5
            End If
            ' The first pass goes on to check the row codes without looking for duplicates or
            ' creating an invoice.
            If bFirstScan Then GoTo CONTINUE_ROWS

            ' An existing document counts as a duplicate when company, source document number and
            ' deal date all match.
            DuplicatesWhere = "IDGRCompany=" & IDCompany & " and Sourcedocno='" & Replace(mDocNo, "'", "''") & "' and dealdate=" & SQLDate(CStr(mDealDate), False, False)
            mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", DuplicatesWhere, "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)

            If Not mInvoice.EOF Then
                ' The user is asked unless an earlier answer was "Add all" or "Skip all". The
                ' company, number and date are shown read-only; only the action can be chosen.
                If eAction = eActions.eNoAction Or eAction = eActions.eAdd Or eAction = eActions.eSkip Then
                    sP = mSAFConnect.Parent.newISAFParams
                    ParamsValue(sP, New String() {"GRcompany"}) = mPartner
                    ParamsValue(sP, New String() {"GRcompany", "ReadOnly"}) = True
                    ParamsValue(sP, New String() {"SourceDocNo"}) = mDocNo
                    ParamsValue(sP, New String() {"SourceDocNo", "ReadOnly"}) = True
                    ParamsValue(sP, New String() {"DealDate"}) = CStr(mDealDate)
                    ParamsValue(sP, New String() {"DealDate", "ReadOnly"}) = True
                    ParamsValue(sP, New String() {"Action"}) = New Object() {SStr(safStrings.str_Add), SStr(safStrings.str_AddAll), SStr(safStrings.str_Skip), SStr(safStrings.str_SkipAll)}
                    ParamsValue(sP, New String() {"Action", "selectonly"}) = True
                    ' Skip is offered by default, except after an earlier Add, when Add is the
                    ' default.
                    If eAction = eActions.eNoAction Then
                        ParamsValue(sP, New String() {"Action", "DefaultValue"}) = SStr(safStrings.str_Skip)
                    ElseIf eAction = eActions.eAdd Then
                        ParamsValue(sP, New String() {"Action", "DefaultValue"}) = SStr(safStrings.str_Add)
                    ElseIf eAction = eActions.eSkip Then
                        ParamsValue(sP, New String() {"Action", "DefaultValue"}) = SStr(safStrings.str_Skip)
                    End If

                    bOK = mCallback.InputBox(1, sP, SAFTypeLibNET.SAFMsgBoxStyle.saOKCancel, SStr(safStrings.str_DocumentExists))
                    ' Cancel returns "Canceled", and ImportData stops at once and writes only the
                    ' report.
                    If Not bOK Then
                        bNeedCancel = True
                        SaveRecord = "Canceled"
                        GoTo CleanUp
                    Else
                        ' On Add, mInvoice still holds the recordset of the existing document, and
                        ' AddNew below adds the new header through it. Skip and Skip all set
                        ' bSkipped, so the rest of this invoice's rows are dropped too.
                        Select Case Convert.ToString(ParamsValue(sP, New String() {"Action"}))
                            Case SStr(safStrings.str_Add)
                                eAction = eActions.eAdd
                            Case SStr(safStrings.str_AddAll)
                                eAction = eActions.eAddAll
                            Case SStr(safStrings.str_Skip)
                                eAction = eActions.eSkip
                                bSkipped = True
                                GoTo SkipRecord
                            Case SStr(safStrings.str_SkipAll)
                                eAction = eActions.eSkipAll
                                bSkipped = True
                                GoTo SkipRecord
                            Case Else
                                eAction = eActions.eSkipAll
                                bSkipped = True
                                Debug.Assert(False)
                                GoTo SkipRecord
                        End Select

                    End If
                Else
                    ' After "Add all" a duplicate gets a new empty recordset without asking. After
                    ' "Skip all" it is skipped without asking.
                    If eAction = eActions.eAddAll Then
                        mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
                    ElseIf eAction = eActions.eSkipAll Then
                        bSkipped = True
                        GoTo SkipRecord
                    End If
                End If
            Else
                ' No duplicate was found, so an empty recordset is opened to add the header.
                mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
            End If
            ' Logging is off while the header is written and is turned back on in both the failure
            ' path and the success path.
            With mInvoice
                .Execute("DisableLogging", Nothing, 0)
                .AddNew()
                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                .Field("IDSAFUser") = mSAFConnect.UserID
                .Field("IDGRDocType") = mDocTypeID
                .Field("IDGRDocSeries") = mDocSeriesID
                .Field("IDGRCurrency") = IDGRCurrency
                ' IDPartner and its name and address come from the payer search; IDGRCompany and
                ' CompanyName come from the partner search.
                .Field("IDPartner") = IDPartner
                .Field("PartnerName") = PartnerName
                .Field("PartnerAddr") = extPartnerAddr
                .Field("IDGRCompany") = IDCompany
                .Field("CompanyName") = CompanyName
                .Field("CompanyAddr") = extCompanyAddr
                .Field("IDPartnerBAcc") = IDPartnerBAcc
                .Field("SourceDocNo") = mDocNo
                .Field("DocDate") = mDocDate
                .Field("DealDate") = mDealDate
                .Field("IDGRTax") = IDGRTax
                .Field("IDBRAccount") = IDBRAccount
                .Field("IDGRTermPayment") = IDGRTermPayment
                .Field("IDGRPriceList") = IDGRPriceList
                .Field("PromptDate") = mPromptDate
                .Field("TaxAmount") = mTaxAmount
                .Field("PenaltyPercent") = mPenaltyPercent
                .Field("PriceCut") = mPriceCut
                .Field("ExchangeRate") = mRate
                .Field("Explanation") = mDescription
                .Field("IDWorker") = IDWorker
                .Field("IDDRStore") = IDDRStore
                .Field("IDGRProject") = IDGRProject
                .Field("IDGRDepartment") = IDGRDepartment
                .Field("IDGARegister1") = IDGARegister1
                .Field("IDGARegister2") = IDGARegister2
                .Field("IDGARegister3") = IDGARegister3
                .Field("IDGARegister4") = IDGARegister4
                .Field("IDGARegister5") = IDGARegister5
                .Field("IDGBRegister1") = IDGBRegister1
                .Field("IDGBRegister2") = IDGBRegister2
                .Field("IDGBRegister3") = IDGBRegister3
                .Field("IDGBRegister4") = IDGBRegister4
                .Field("IDGBRegister5") = IDGBRegister5
                .Update()
                If .IsValid Then
                    ' An audit entry is written only when the audit settings for this document
                    ' name ask for adds.
                    If mSAFConnect.GetAudit(0, "Document", mDocName, 0, SAFTypeLibNET.LogActionEnum.eSAFAuditAdd) = SAFTypeLibNET.LogActionEnum.eSAFAuditAdd Then
                        mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.saAdd, mDocName, .Field("ID"), mDocName & " Added ID:" & .Field("ID") & vbCrLf & "From: PDIMPORT", "", 0)
                    End If
                Else
                    ' The object's default message becomes the row message shown in the report.
                    SaveRecord = Convert.ToString(.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saDefaultMsg))
                    ' The next row of this invoice tries the header again instead of writing
                    ' under the one that failed.
                    mLastDocStr = ""
                    .Execute("EnableLogging", Nothing, 0)
                    GoTo CleanUp
                End If
                .Execute("EnableLogging", Nothing, 0)
            End With
        End If
        ' Rows that follow a skipped header have the same key and never re-enter the header part,
        ' so this sends each of them to SkipRecord.
        If bSkipped Then GoTo SkipRecord
CONTINUE_ROWS:
        ' Header IDs are cleared so a row does not inherit them. A header tax "A" with a blank row
        ' tax gives the row NULL, not the header's tax.
        IDGRTax = 0
        IDBRAccount = 0
        IDGRDepartment = 0
        IDDRStore = 0
        IDGRProject = 0
        IDWorker = 0
        IDGARegister1 = 0
        IDGARegister2 = 0
        IDGARegister3 = 0
        IDGARegister4 = 0
        IDGARegister5 = 0
        IDGBRegister1 = 0
        IDGBRegister2 = 0
        IDGBRegister3 = 0
        IDGBRegister4 = 0
        IDGBRegister5 = 0
        On Error Resume Next
        ' Row codes are looked up in the same caches the header part fills. Locals not set here
        ' stay 0 because each call starts them at 0.
        If gArticleIDColl.ContainsKey(mArticle) Then
            IDGRArticle = gArticleIDColl.Item(mArticle)
        End If
        If mRDepartment <> "" AndAlso gDepartmentIDColl.ContainsKey(mRDepartment) Then
            IDGRDepartment = gDepartmentIDColl.Item(mRDepartment)
        End If
        If mRTax <> "" AndAlso gTaxIDColl.ContainsKey(mRTax) Then
            IDGRTax = gTaxIDColl.Item(mRTax)
        End If
        If mRAccount <> "" AndAlso gAccountIDColl.ContainsKey(mRAccount) Then
            IDBRAccount = gAccountIDColl.Item(mRAccount)
        End If
        If mRStore <> "" AndAlso gStoreIDColl.ContainsKey(mRStore) Then
            IDDRStore = gStoreIDColl.Item(mRStore)
        End If
        If mRProject <> "" AndAlso gProjectIDColl.ContainsKey(mRProject) Then
            IDGRProject = gProjectIDColl.Item(mRProject)
        End If
        If mRWorker <> "" AndAlso gWorkerIDColl.ContainsKey(mRWorker) Then
            IDWorker = gWorkerIDColl.Item(mRWorker)
        End If
        If mRKontoReg1 <> "" AndAlso gKontoReg1IDColl.ContainsKey(mRKontoReg1) Then
            IDGARegister1 = gKontoReg1IDColl.Item(mRKontoReg1)
        End If
        If mRKontoReg2 <> "" AndAlso gKontoReg2IDColl.ContainsKey(mRKontoReg2) Then
            IDGARegister2 = gKontoReg2IDColl.Item(mRKontoReg2)
        End If
        If mRKontoReg3 <> "" AndAlso gKontoReg3IDColl.ContainsKey(mRKontoReg3) Then
            IDGARegister3 = gKontoReg3IDColl.Item(mRKontoReg3)
        End If
        If mRKontoReg4 <> "" AndAlso gKontoReg4IDColl.ContainsKey(mRKontoReg4) Then
            IDGARegister4 = gKontoReg4IDColl.Item(mRKontoReg4)
        End If
        If mRKontoReg5 <> "" AndAlso gKontoReg5IDColl.ContainsKey(mRKontoReg5) Then
            IDGARegister5 = gKontoReg5IDColl.Item(mRKontoReg5)
        End If
        If mRKorrespReg1 <> "" AndAlso gKorrespReg1IDColl.ContainsKey(mRKorrespReg1) Then
            IDGBRegister1 = gKorrespReg1IDColl.Item(mRKorrespReg1)
        End If
        If mRKorrespReg2 <> "" AndAlso gKorrespReg2IDColl.ContainsKey(mRKorrespReg2) Then
            IDGBRegister2 = gKorrespReg2IDColl.Item(mRKorrespReg2)
        End If
        If mRKorrespReg3 <> "" AndAlso gKorrespReg3IDColl.ContainsKey(mRKorrespReg3) Then
            IDGBRegister3 = gKorrespReg3IDColl.Item(mRKorrespReg3)
        End If
        If mRKorrespReg4 <> "" AndAlso gKorrespReg4IDColl.ContainsKey(mRKorrespReg4) Then
            IDGBRegister4 = gKorrespReg4IDColl.Item(mRKorrespReg4)
        End If
        If mRKorrespReg5 <> "" AndAlso gKorrespReg5IDColl.ContainsKey(mRKorrespReg5) Then
            IDGBRegister5 = gKorrespReg5IDColl.Item(mRKorrespReg5)
        End If
        If mRRetailTax <> "" AndAlso gTaxIDColl.ContainsKey(mRRetailTax) Then
            IDGRRetailTax = gTaxIDColl.Item(mRRetailTax)
        End If

        ' From here any runtime error ends the row with the insert-failed text.
        On Error GoTo CleanUp
        If IDGRArticle = 0 Then
            IDGRArticle = GetRegisterID("GRArticle", mArticle, "ExportCode", False, mArticleName)
            If IDGRArticle = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRArticle", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mArticle
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRArticle", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mArticle
                    GoTo CleanUp
                End If
            Else
                gArticleIDColl.Add(mArticle, IDGRArticle)
            End If
        End If

        ' The unit comes from the article. If the article ID is 0 the query finds no row, and
        ' reading IDGRUnit raises, ending the row in CleanUp.
        CRS = mSAFServer.InitObject("Select A.IDGRUnit from GRARticle A where A.ID=" & IDGRArticle, "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)

        IDGRUnit = CRS("IDGRUnit")
        CRS = Nothing

        ' BaseQuantity gets the article's unit as both of its unit arguments, together with the
        ' file quantity.
        BaseUnit = BaseQuantity(IDGRUnit, IDGRUnit, mQuantity)

        If IDGRDepartment = 0 And mRDepartment <> "" Then
            IDGRDepartment = GetRegisterID("GRDepartment", mRDepartment, "ExportCode", False, mRDepartmentName)
            If IDGRDepartment = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRDepartment
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRDepartment
                    GoTo CleanUp
                End If
            Else
                gDepartmentIDColl.Add(mRDepartment, IDGRDepartment)
            End If
        End If

        ' The row tax is looked up before the retail tax, so a code shared by both is cached by
        ' this block.
        If IDGRTax = 0 And mRTax <> "" Then
            IDGRTax = GetRegisterID("GRTax", mRTax, "ExportCode", True, "")
            If IDGRTax = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRTax
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRTax
                    GoTo CleanUp
                End If
            Else
                gTaxIDColl.Add(mRTax, IDGRTax)
            End If
        End If
        ' Only O and J files resolve the retail tax; for M files IDGRRetailTax stays 0 and no
        ' retail columns are written.
        If bJae Then
            If IDGRRetailTax = 0 And mRRetailTax <> "" Then
                IDGRRetailTax = GetRegisterID("GRTax", mRRetailTax, "ExportCode", True, "")
                If IDGRRetailTax = 0 Then
                    If bFirstScan Then
                        mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRRetailTax
                        mLogCol.Add(mStr)
                    Else
                        SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("GRTax", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRRetailTax
                        GoTo CleanUp
                    End If
                Else
                    gTaxIDColl.Add(mRRetailTax, IDGRRetailTax)
                End If
            End If
        End If

        If Not IDBRAccount <> 0 And mRAccount <> "" Then
            IDBRAccount = GetRegisterID("BRAccount", mRAccount, "ExportCode", True, mRAccountName)
            If IDBRAccount = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRAccount
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRAccount
                    GoTo CleanUp
                End If
            Else
                gAccountIDColl.Add(mRAccount, IDBRAccount)
            End If
        End If

        If IDDRStore = 0 And mRStore <> "" Then
            IDDRStore = GetRegisterID("DRStore", mRStore, "", False, "")
            If IDDRStore = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRStore
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("DRStore", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRStore
                    GoTo CleanUp
                End If
            Else
                gStoreIDColl.Add(mRStore, IDDRStore)
            End If
        End If

        If Not IDWorker <> 0 And mRWorker <> "" Then
            IDWorker = GetRegisterID("EREMPLOYEE", mRWorker, "ExportCode", True, "")
            If IDWorker = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRWorker
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRWorker
                    GoTo CleanUp
                End If
            Else
                gWorkerIDColl.Add(mRWorker, IDWorker)
            End If
        End If

        If Not IDGRProject <> 0 And mRProject <> "" Then
            IDGRProject = GetRegisterID("GRProject", mRProject, "ExportCode", False, mRProjectName)
            If IDGRProject = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRProject
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRProject
                    GoTo CleanUp
                End If
            Else
                gProjectIDColl.Add(mRProject, IDGRProject)
            End If
        End If

        If Not IDGARegister1 <> 0 And mRKontoReg1 <> "" Then
            IDGARegister1 = GetRegisterID("GARegister1", mRKontoReg1, "ExportCode", False, "")
            If IDGARegister1 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg1
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg1
                    GoTo CleanUp
                End If
            Else
                gKontoReg1IDColl.Add(mRKontoReg1, IDGARegister1)
            End If
        End If

        If Not IDGARegister2 <> 0 And mRKontoReg2 <> "" Then
            IDGARegister2 = GetRegisterID("GARegister2", mRKontoReg2, "ExportCode", False, "")
            If IDGARegister2 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg2
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg2
                    GoTo CleanUp
                End If
            Else
                gKontoReg2IDColl.Add(mRKontoReg2, IDGARegister2)
            End If
        End If

        If Not IDGARegister3 <> 0 And mRKontoReg3 <> "" Then
            IDGARegister3 = GetRegisterID("GARegister3", mRKontoReg3, "ExportCode", False, "")
            If IDGARegister3 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg3
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg3
                    GoTo CleanUp
                End If
            Else
                gKontoReg3IDColl.Add(mRKontoReg3, IDGARegister3)
            End If
        End If

        If Not IDGARegister4 <> 0 And mRKontoReg4 <> "" Then
            IDGARegister4 = GetRegisterID("GARegister4", mRKontoReg4, "ExportCode", False, "")
            If IDGARegister4 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg4
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg4
                    GoTo CleanUp
                End If
            Else
                gKontoReg4IDColl.Add(mRKontoReg4, IDGARegister4)
            End If
        End If

        If Not IDGARegister5 <> 0 And mRKontoReg5 <> "" Then
            IDGARegister5 = GetRegisterID("GARegister5", mRKontoReg5, "ExportCode", False, "")
            If IDGARegister5 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg5
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GARegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKontoReg5
                    GoTo CleanUp
                End If
            Else
                gKontoReg5IDColl.Add(mRKontoReg5, IDGARegister5)
            End If
        End If
        If Not IDGBRegister1 <> 0 And mRKorrespReg1 <> "" Then
            IDGBRegister1 = GetRegisterID("GBRegister1", mRKorrespReg1, "ExportCode", False, "")
            If IDGBRegister1 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg1
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister1", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg1
                    GoTo CleanUp
                End If
            Else
                gKorrespReg1IDColl.Add(mRKorrespReg1, IDGBRegister1)
            End If
        End If

        If Not IDGBRegister2 <> 0 And mRKorrespReg2 <> "" Then
            IDGBRegister2 = GetRegisterID("GBRegister2", mRKorrespReg2, "ExportCode", False, "")
            If IDGBRegister2 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg2
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister2", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg2
                    GoTo CleanUp
                End If
            Else
                gKorrespReg2IDColl.Add(mRKorrespReg2, IDGBRegister2)
            End If
        End If
        If Not IDGBRegister3 <> 0 And mRKorrespReg3 <> "" Then
            IDGBRegister3 = GetRegisterID("GBRegister3", mRKorrespReg3, "ExportCode", False, "")
            If IDGBRegister3 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg3
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister3", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg3
                    GoTo CleanUp
                End If
            Else
                gKorrespReg3IDColl.Add(mRKorrespReg3, IDGBRegister3)
            End If
        End If

        If Not IDGBRegister4 <> 0 And mRKorrespReg4 <> "" Then
            IDGBRegister4 = GetRegisterID("GBRegister4", mRKorrespReg4, "ExportCode", False, "")
            If IDGBRegister4 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg4
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister4", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg4
                    GoTo CleanUp
                End If
            Else
                gKorrespReg4IDColl.Add(mRKorrespReg4, IDGBRegister4)
            End If
        End If

        If Not IDGBRegister5 <> 0 And mRKorrespReg5 <> "" Then
            IDGBRegister5 = GetRegisterID("GBRegister5", mRKorrespReg5, "ExportCode", False, "")
            If IDGBRegister5 = 0 Then
                If bFirstScan Then
                    mStr = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg5
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GBRegister5", SAFTypeLibNET.SAFLanguageEnum.safDefault, SAFTypeLibNET.SAFLanguageEnum.safLicense) & ": " & mRKorrespReg5
                    GoTo CleanUp
                End If
            Else
                gKorrespReg5IDColl.Add(mRKorrespReg5, IDGBRegister5)
            End If
        End If


        ' Only the second pass writes rows. The first pass has already resolved or logged every
        ' code.
        If Not bFirstScan Then
            If bJae Then
                ' The retail tax amount is the tax share of a price that already includes the tax.
                ' For 120 at 20 percent: 120 − 120 / 1.2 = 20. Without a matching tax row the
                ' retail columns are left out of the insert entirely.
                CRS = mSAFConnect.Parent.InitObject("SELECT ID, TaxPercent FROM GRTax WHERE ID=" & IDGRRetailTax, "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
                If Not CRS Is Nothing Then
                    If Not CRS.EOF Then
                        mRRetailTax = CRS("TaxPercent")
                        If mRRetailTax <> "" Then
                            mRRetailTaxAmount = CDbl(mRRetailAmount) - CDbl(mRRetailAmount) / (1 + CDbl(mRRetailTax) / 100)
                            sRetailCols = ", RetailAmount, IDRetailTax, RetailTaxAmount"
                            sRetailValues = ", " & SQLDouble(CDbl(mRRetailAmount)) & ", " & If(IDGRRetailTax = 0, "NULL", CStr(IDGRRetailTax)) & ", " & SQLDouble(CDbl(mRRetailTaxAmount))
                        End If
                    End If
                End If
                CRS = Nothing
            End If
            ' INSERT … SELECT copies the article's name, type and unit from GRArticle. The header
            ' ID and company come from mInvoice. Every optional ID of 0 becomes NULL. If the
            ' article row were absent the SELECT would insert nothing.
            sSQL = "INSERT INTO " & mDocName & "Row (Quantity, BaseQuantity,Amount,TaxAmount, Name, ArticleType, IDGRTax, IDGRArticle, IDGRUnit, IDBRAccount, ID" & mDocName & ", IDGRDepartment, IDGRCompany" & sRetailCols & ", IDDRStore, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5) " & _
            "SELECT " & SQLDouble(mQuantity) & ", " & SQLDouble(BaseUnit) & ", " & SQLDouble(mAmount) & ", " & SQLDouble(mRTaxAmount) & ", A.Name, A.ArticleType, " & If(IDGRTax = 0, "NULL", CStr(IDGRTax)) & ", A.ID, A.IDGRUnit, " & If(IDBRAccount = 0, "NULL", CStr(IDBRAccount)) & ", " & mInvoice.Field("ID") & ", " & If(IDGRDepartment = 0, "NULL", CStr(IDGRDepartment)) & ", " & mInvoice.Field("IDGRCompany") & sRetailValues & ", " & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ", " & If(IDGRProject = 0, "NULL", CStr(IDGRProject)) & ", " & If(IDWorker = 0, "NULL", CStr(IDWorker)) & ", " & If(IDGARegister1 = 0, "NULL", CStr(IDGARegister1)) & ", " & If(IDGARegister2 = 0, "NULL", CStr(IDGARegister2)) & ", " & If(IDGARegister3 = 0, "NULL", CStr(IDGARegister3)) & ", " & If(IDGARegister4 = 0, "NULL", CStr(IDGARegister4)) & ", " & If(IDGARegister5 = 0, "NULL", CStr(IDGARegister5)) & ", " & If(IDGBRegister1 = 0, "NULL", CStr(IDGBRegister1)) & ", " & If(IDGBRegister2 = 0, "NULL", CStr(IDGBRegister2)) & ", " & If(IDGBRegister3 = 0, "NULL", CStr(IDGBRegister3)) & ", " & If(IDGBRegister4 = 0, "NULL", CStr(IDGBRegister4)) & ", " & If(IDGBRegister5 = 0, "NULL", CStr(IDGBRegister5)) & " FROM GRArticle A WHERE A.ID=" & IDGRArticle

            ' The insert runs without logging; a False result ends the row with the insert-failed
            ' text.
            bOK = mSAFConnect.ExecuteSQL(sSQL, SAFTypeLibNET.AS_SQL_NOLOG)
            If Not bOK Then GoTo CleanUp
            ' "OK!" appears as the row message in the report.
            Return "OK!"
        End If
        ' ImportData ignores this first-pass result except that it is not "Canceled".
        Return "FirstScanOK!"

SkipRecord:
        ' Dropping mInvoice keeps a skipped duplicate from getting AfterUpdate when the key
        ' changes or at the end.
        mInvoice = Nothing
        Return SStr(safStrings.str_Skipped)

CleanUp:
        spUpdate = Nothing
        CRS = Nothing
        ' A failure path that set no text reports the generic insert-failed message.
        If SaveRecord = "" Then
            SaveRecord = SStr(safStrings.str_ErrInsertRecord)
        End If
    End Function

    ''' <summary>
    ''' This plugin only imports.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        ' Returning False tells the host there are no export options to set.
        Return False

    End Function

    ''' <summary>
    ''' Export is not supported; the host gets Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        Return Nothing
    End Function

End Class
