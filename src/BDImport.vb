' Imports bookings from a semicolon-separated .txt or .csv file, or from a .dbf table, into
' BDBookingO documents. Each run of consecutive rows with the same dates, document number and
' description becomes one document header, and each row becomes one inserted document row.
' ImportData opens the source and scans the rows in two passes. The checking pass runs
' CheckRowData and SaveRecord only to resolve article, account, employee, project and department
' codes, and it gathers the codes that are missing. The writing pass then stores headers and rows,
' either at once or after the user agrees. SaveRecord depends on the values CheckRowData leaves in
' the m-fields and on mLastDocStr, mInvoice, bSkipped and eAction carried between calls; messages
' go to an .err file and a dialog, and a fully processed file is renamed with an .old suffix.
Option Compare Text
Imports Mellaria.SAF.SAFPluginNet
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFCompNET
Imports System.Collections.Generic
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.IO
''' <summary>
''' The host creates this class through its ProgId. ImportData is the working entry point, and
''' CheckRowData and SaveRecord run once per row, passing data through the instance fields below.
''' </summary>
<System.Runtime.InteropServices.ProgId("BDImport_NET.BDImport")> _
Public Class BDImport
    Implements ISAFImportExportNET
    ''' <summary>
    ''' The adapter, table, connection and command are created only for .dbf sources. DT holds every
    ''' row of the table, and mCurrentRow holds the row CheckRowData reads.
    ''' </summary>
    Private mOleDataAdapter As System.Data.OleDb.OleDbDataAdapter
    Private DT As System.Data.DataTable
    Private mCurrentRow As DataRow
    Private mOLEConn As System.Data.OleDb.OleDbConnection
    Private mOLECommand As System.Data.OleDb.OleDbCommand
    Private mCallback As ISAFCallback
    Private mProperties As ISAFParams
    ''' <summary>
    ''' True while the current source is a .dbf table; CheckRowData uses it to choose between
    ''' reading mCurrentRow and splitting mFileRow.
    ''' </summary>
    Private mUseADO As Boolean
    ''' <summary>
    ''' The current trimmed text line, set by ImportData before each CheckRowData call.
    ''' </summary>
    Private mFileRow As String
    Private mImportType As String
    ''' <summary>
    ''' Recordset of the document header that is receiving rows. SaveRecord sets it when a header
    ''' opens, and it is cleared after AfterUpdate runs or when the document is skipped.
    ''' </summary>
    Private mInvoice As ISAFObject
    Private mDocName As String
    Private mLastSaved As String
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mWorker As String
    Private mProject As String
    ''' <summary>
    ''' Per-row values that CheckRowData fills and SaveRecord uses. A date equal to
    ''' Date.FromOADate(0) means the value was missing.
    ''' </summary>
    Private mDocDate As Date
    Private mDealDate As Date
    Private mAccount As String
    Private mDocNo As String
    Private mDescription As String
    Private mDepartment As String
    ''' <summary>
    ''' Grouping key of the open document: doc date, deal date, doc number and description joined
    ''' together. A row whose key differs starts a new document.
    ''' </summary>
    Private mLastDocStr As String
    Private mAmount As Decimal
    Private mArticle As String
    Private mRAccount As String
    Private mRDepartment As String
    Private mRWorker As String
    Private mRProject As String
    Private mSisKuup As Date
    Private mSTLLipp As String
    Private mTellimLipp As String
    ''' <summary>
    ''' True for type M files and False for type O; it decides which side of the inserted row the
    ''' account and department go to.
    ''' </summary>
    Private bMType As Boolean
    Private mLog As String
    ''' <summary>
    ''' True during the checking pass, when SaveRecord resolves codes and logs failures but writes
    ''' nothing.
    ''' </summary>
    Private bFirstScan As Boolean
    Private mStr As String
    ''' <summary>
    ''' Text sources only: each header column name, after the H_/L_ renaming, is the key, and the
    ''' column's position is stored as a string.
    ''' </summary>
    Private mFields As Collection
    ''' <summary>
    ''' UCol and RCol collect renamed columns and U_ or I_ prefixed column names from the header.
    ''' </summary>
    Private UCol As HashSet(Of String)
    Private RCol As HashSet(Of String)
    Private UFields As Dictionary(Of String, String)
    Private RFields As Dictionary(Of String, String)
    ''' <summary>
    ''' Set when the user cancels the existing-document prompt.
    ''' </summary>
    Private bNeedCancel As Boolean
    ''' <summary>
    ''' True while rows of a document the user chose to skip are arriving. It is cleared only when
    ''' the grouping key changes, so every following row of that document is skipped too.
    ''' </summary>
    Private bSkipped As Boolean
    ''' <summary>
    ''' Remembered answer to the existing-document prompt. Only SaveRecord assigns it, so an Add all
    ''' or Skip all answer also applies to later files imported by the same instance.
    ''' </summary>
    Private eAction As eActions
    Private mPartnerID As Integer


    ''' <summary>
    ''' ImportData and SaveRecord use the stored callback for prompts, progress updates and the
    ''' cancel check, so it should be set before ImportData runs.
    ''' </summary>
    Private WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property
    ''' <summary>
    ''' File-dialog filter offered to the host, taken from the localized strings.
    ''' </summary>
    Private ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return SStr(UIStrings.safStrings.strBDFileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing on every path and reports its results through the callback, the .err file
    ''' and the rename. Control moves by labels: a failure before the scan jumps to Err_Out, the
    ''' scans loop back to FirstScan or RestartSCan for the writing pass, and both NextFile and
    ''' Err_Out fall through to CleanUp.
    ''' </summary>
    Private Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        ' sErr holds the message reported at Err_Out.
        Dim sErr As String = ""
        Dim i As Integer
        Dim RowCount As Integer
        Dim mDir As String
        Dim mFile As String
        Dim sMessages As String = ""
        Dim mFileRows() As String = New String() {}
        Dim sRowMessage As String
        Dim ErrDesc As String
        Dim R As Integer
        Dim objParams As ISAFParams
        Dim bImported As Boolean
        Dim FullColName As String
        Dim Header() As String

        ' Until NextFile, any runtime error jumps to Err_Out and reports whatever text sErr held
        ' at that moment.
        On Error GoTo Err_Out
        mSAFConnect = SAFConnect
        ' The instance may import several files: only a .dbf file reads through ADO.
        mUseADO = False

        If mSAFConnect Is Nothing Then
            ' Without a connection nothing is reported, not even to the .err file.
            Return Nothing
        End If

        ' Looks up a unit ID in three tries: SAFINDEX 'SAFTk', then code 'tk', then code '-'. If
        ' all three find nothing, the import stops with a message.
        Dim rsUnit As ISAFObject = mSAFConnect.Parent.InitObject("Select ID from GRUnit where SAFINDEX='SAFTk'", "", "", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)

        If rsUnit.EOF Then
            rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='tk'", "", "", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
        End If
        If rsUnit.EOF Then
            rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='-'", "", "", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
        End If
        If rsUnit.EOF Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrUnit), SAFMsgBoxStyle.saExclamation, "", "", 0)
            GoTo Err_Out
        End If
        mDefaultIDGRUnit = rsUnit.Field("ID")
        rsUnit = Nothing
        mSAFServer = mSAFConnect.Parent

        ' sErr is set before each stage, so a runtime error that jumps to Err_Out is reported with
        ' the text of the stage that failed.
        sErr = SStr(UIStrings.safStrings.str_ErrOpenFile) 'Error: Faili avamine ebaõnnestus! (vigase failinimega ilmselt)
        ' Option Compare Text makes the extension tests case-insensitive, so DATA.TXT takes this
        ' branch too. Any other extension goes straight to Err_Out with the open-file message.
        If Right(FileName, 4) = ".txt" Or Right(FileName, 4) = ".csv" Then
            Dim sr As StreamReader = New StreamReader(FileName, Encoding.Default, True)
            Dim FileContent As String = sr.ReadToEnd()
            sr.Close()
            ' Rows are split on CR+LF only. RowCount is the last index, so a header plus three
            ' data rows with a final line break gives five elements and RowCount 4; the trailing
            ' empty row later returns IncorrectInvoice and is passed over.
            mFileRows = Split(FileContent, vbCrLf)
            RowCount = UBound(mFileRows)
            ' For C:\in\XM01.txt, mDir is C:\in and mFile is XM01.txt. A name without a backslash
            ' makes Left fail, which ends at Err_Out.
            mDir = Left(FileName, InStrRev(FileName, "\") - 1)
            mFile = Right(FileName, Len(FileName) - Len(mDir) - 1)
            ' A file with only a header line, or with no line break at all, has RowCount 0 and
            ' ends at Err_Out.
            If RowCount = 0 Then GoTo Err_Out
        ElseIf Right(FileName, 4) = ".dbf" Then
            mUseADO = True
            mOLEConn = New System.Data.OleDb.OleDbConnection
            mDir = Left(FileName, InStrRev(FileName, "\") - 1)
            mFile = Right(FileName, Len(FileName) - Len(mDir) - 1)
            If Right(mFile, 4) = ".dbf" Then
                mFile = Left(mFile, Len(mFile) - 4)
            End If
            ' The Visual FoxPro OLE DB provider opens the folder as the data source, and the table
            ' is queried by the file name without its extension, so XM01.dbf reads table XM01.
            mOLEConn.ConnectionString = "Provider=VFPOLEDB.1;Data Source=" + mDir
            mOLEConn.Open()
            mOLECommand = New System.Data.OleDb.OleDbCommand("select * from " & mFile, mOLEConn)
            mOleDataAdapter = New System.Data.OleDb.OleDbDataAdapter(mOLECommand)
            DT = New System.Data.DataTable
            mOleDataAdapter.Fill(DT)
            If DT Is Nothing Then
                GoTo Err_Out
            ElseIf DT.Rows.Count = 0 Then

                GoTo Err_Out
            End If
            RowCount = DT.Rows.Count

        Else
            GoTo Err_Out
        End If
        ' The second character of the file name picks the booking side: XM01 gives M, XO01 gives
        ' O, and anything else stops with the invalid-type message.
        mImportType = Mid(mFile, 2, 1)
        mDocName = "BDBookingO"
        If mImportType = "M" Then
            bMType = True
        ElseIf mImportType = "O" Then
            bMType = False
        Else
            sErr = SStr(UIStrings.safStrings.str_ErrInvalidTypeB)
            GoTo Err_Out
        End If
        ' The document type and series come from the user's options for BDBookingO. A zero for
        ' either stops the import before any row is read.
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocSeries", 0, False)
        If mDocTypeID = 0 Then
            sErr = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER)
            GoTo Err_Out
        ElseIf mDocSeriesID = 0 Then
            sErr = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER)
            GoTo Err_Out
        End If

        If Not mCallback Is Nothing Then
            ' The bar is sized for two passes over the rows plus two extra ticks, so 10 rows give
            ' 22.
            Call mCallback.Notify(124, AS_NOTIFY_INIT_BAR, "", RowCount * 2 + 2)
            Call mCallback.Notify(124, AS_NOTIFY_UPDATE_BAR, "", Nothing)
        End If

        sErr = SStr(UIStrings.safStrings.str_ErrDataError) 'Error: Faili lugemine ebaõnnestus!

        bFirstScan = True
        ' mLogCol is a case-insensitive set, so a code that is missing on many rows is listed
        ' once.
        mLogCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If mUseADO Then
            '*** DBF
            UCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            RCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' In the .dbf branch an H_ or L_ column is renamed to U_ or I_ and added to UCol. The
            ' second test then sees the new name, so the column also goes into RCol: H_X ends up
            ' as U_X in both sets.
            For i = 0 To DT.Columns.Count - 1
                FullColName = DT.Columns(i).ColumnName
                If Left(FullColName, 2) = "H_" Or Left(FullColName, 2) = "L_" Then
                    If Left(FullColName, 2) = "H_" Then
                        FullColName = "U_" & Right(FullColName, Len(FullColName) - 2)
                    Else
                        FullColName = "I_" & Right(FullColName, Len(FullColName) - 2)
                    End If
                    UCol.Add(FullColName)
                End If
                If Left(FullColName, 2) = "U_" Or Left(FullColName, 2) = "I_" Then
                    RCol.Add(FullColName)
                End If


            Next

' The writing pass re-enters here with bFirstScan False, and every row is checked again so the
' m-fields hold that row's values.
FirstScan:
            For R = 0 To DT.Rows.Count - 1
                mCurrentRow = DT.Rows(R)
                ' IncorrectInvoice rows are passed over with no message in either pass.
                sRowMessage = CheckRowData()
                If sRowMessage = "IncorrectInvoice" Then

                Else

                    ' A row that fails CheckRowData keeps its validation text and is never sent to
                    ' SaveRecord.
                    If sRowMessage = "" Then
                        sRowMessage = SaveRecord()
                        If sRowMessage = "Canceled" Then
                            sMessages = sMessages & vbCrLf & SStr(UIStrings.safStrings.str_Canceled)
                            ' Cancelling jumps to NextFile. Rows already written stay and the
                            ' report is still produced, but bImported stays False.
                            GoTo NextFile
                        End If
                    End If

                    If Not bFirstScan Then
                        ' Each message is padded before the document number. OK!, at 3 characters,
                        ' gets 37 spaces to reach 40, while a message of 39 characters or more
                        ' gets one space.
                        sMessages = If(Trim(sMessages) = "", "", sMessages & vbCrLf) & sRowMessage & New String(" "c, 40 - If(Len(sRowMessage) < 40, Len(sRowMessage), 39)) & " Doc no: " & mDocNo & "   Date: " & mDocDate
                    End If
                End If
                If Not mCallback Is Nothing Then
                    ' A False return from Notify means the user cancelled. CleanUp skips the log
                    ' and dialogs, and bImported stays False, so the file is not renamed.
                    If Not mCallback.Notify(124, AS_NOTIFY_UPDATE_BAR, "", Nothing) Then
                        GoTo CleanUp
                    End If
                End If
            Next

            mStr = ""
            ' Only log entries that start with the add, missing or field-missing texts are shown.
            ' The field-missing text is compared on all but its last three characters.
            If bFirstScan Then
                For Each mLog In mLogCol
                    If Left(mLog, Len(SStr(UIStrings.safStrings.str_ErrAdd))) = SStr(UIStrings.safStrings.str_ErrAdd) Or _
                        Left(mLog, Len(SStr(UIStrings.safStrings.str_ErrMissing))) = SStr(UIStrings.safStrings.str_ErrMissing) Or _
                        Left(mLog, Len(SStr(UIStrings.safStrings.str_FieldMissing)) - 3) = Left(SStr(UIStrings.safStrings.str_FieldMissing), Len(SStr(UIStrings.safStrings.str_FieldMissing)) - 3) Then
                        mStr = mStr & vbCrLf & mLog
                    End If
                Next
                If mStr <> "" Then
                    ' The collected problems also head the message list that goes to the .err
                    ' file.
                    sMessages = mStr & vbCrLf & sMessages
                    ' Only Yes starts the writing pass. Any other answer goes to
                    ' NextFile, so no document is written and the file keeps its name.
                    If mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrLogQuestion) & vbCrLf & mStr, SAFMsgBoxStyle.safYesNo Or SAFMsgBoxStyle.safExclamation Or SAFMsgBoxStyle.safDefaultButton2, "", "", 0) = SAFMsgBoxResult.safYES Then 'Jätkata?

                        bFirstScan = False
                        GoTo FirstScan

                    Else
                        GoTo NextFile
                    End If
                Else
                    ' With nothing to report, the writing pass starts at once without asking.
                    bFirstScan = False : GoTo FirstScan
                End If
            Else
            End If

            ' The last document is completed here, because SaveRecord runs AfterUpdate on a
            ' document only when the next key appears.
            If Not bFirstScan Then

                If Not mInvoice Is Nothing Then
                    If Not mInvoice.EOF And Not mInvoice.BOF Then
                        objParams = mSAFConnect.Parent.newISAFParams
                        Call set_ParamsValue(objParams, New String() {"ID", "1"}, mInvoice.Field("ID"))
                        mInvoice.Execute("AfterUpdate", objParams, 0)
                        objParams = Nothing
                        mInvoice = Nothing
                    End If
                End If


            End If

            '*** DBF end
        Else
            '*** TXT
            Header = Split(Trim(mFileRows(0)), ";")


            ' Header fields are split on semicolons. H_ and L_ names are renamed to U_ and I_ and
            ' go only to UCol, other U_ and I_ names go only to RCol, and every column is entered
            ' in mFields.
            mFields = New Collection
            UCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            RCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To UBound(Header)
                FullColName = Header(i)
                If Left(FullColName, 2) = "H_" Or Left(FullColName, 2) = "L_" Then
                    If Left(FullColName, 2) = "H_" Then
                        FullColName = "U_" & Right(FullColName, Len(FullColName) - 2)
                    Else
                        FullColName = "I_" & Right(FullColName, Len(FullColName) - 2)
                    End If
                    UCol.Add(FullColName)
                Else
                    If Left(FullColName, 2) = "U_" Or Left(FullColName, 2) = "I_" Then
                        RCol.Add(FullColName)
                    End If
                End If

                ' The key is the column name and the value is its index, so mFields.Item("DokNr")
                ' may return "3", which CheckRowData uses as the array index. A repeated name
                ' makes Add raise an error, which leads to Err_Out.
                mFields.Add(CStr(i), FullColName)

            Next
RestartSCan:

            ' Data rows start at index 1, after the header.
            For R = 1 To RowCount

                mFileRow = Trim(mFileRows(R))

                sRowMessage = CheckRowData()
                If sRowMessage = "IncorrectInvoice" Then


                Else

                    If sRowMessage = "" Then
                        sRowMessage = SaveRecord()
                        If sRowMessage = "Canceled" Then
                            sMessages = sMessages & vbCrLf & SStr(UIStrings.safStrings.str_Canceled)
                            GoTo NextFile
                        End If
                    End If

                    If Not bFirstScan Then
                        sMessages = If(Trim(sMessages) = "", "", sMessages & vbCrLf) & SStr(UIStrings.safStrings.str_row) & R + 1 & " " & sRowMessage & New String(" "c, 40 - If(Len(sRowMessage) < 40, Len(sRowMessage), 39)) & " Doc no: " & mDocNo & "   Date: " & mDocDate

                    End If
                End If

                If Not mCallback Is Nothing Then
                    If Not mCallback.Notify(124, AS_NOTIFY_UPDATE_BAR, "", Nothing) Then
                        GoTo CleanUp
                    End If
                End If

            Next

            mStr = ""
            If bFirstScan Then
                For Each mLog In mLogCol
                    If Left(mLog, Len(SStr(UIStrings.safStrings.str_ErrAdd))) = SStr(UIStrings.safStrings.str_ErrAdd) Or _
                        Left(mLog, Len(SStr(UIStrings.safStrings.str_ErrMissing))) = SStr(UIStrings.safStrings.str_ErrMissing) Or _
                        Left(mLog, Len(SStr(UIStrings.safStrings.str_FieldMissing)) - 3) = Left(SStr(UIStrings.safStrings.str_FieldMissing), Len(SStr(UIStrings.safStrings.str_FieldMissing)) - 3) Then
                        mStr = mStr & vbCrLf & mLog
                    End If
                Next
                If mStr <> "" Then
                    sMessages = mStr & vbCrLf & sMessages
                    If mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrLogQuestion) & vbCrLf & mStr, SAFMsgBoxStyle.safYesNo Or SAFMsgBoxStyle.safExclamation Or SAFMsgBoxStyle.safDefaultButton2, "", "", 0) = SAFMsgBoxResult.safYES Then 'Jätkata?

                        bFirstScan = False
                        GoTo RestartSCan

                    Else
                        GoTo NextFile
                    End If
                Else
                    bFirstScan = False : GoTo RestartSCan
                End If
            Else
            End If

            If Not bFirstScan Then

                ' After a completed loop R is RowCount + 1, so the test holds and the last open
                ' document gets AfterUpdate.
                If R >= RowCount And Not mInvoice Is Nothing Then
                    If Not mInvoice.EOF And Not mInvoice.BOF Then
                        objParams = mSAFConnect.Parent.newISAFParams
                        Call set_ParamsValue(objParams, New String() {"ID", "1"}, mInvoice.Field("ID"))
                        mInvoice.Execute("AfterUpdate", objParams, 0)
                        objParams = Nothing
                        mInvoice = Nothing
                    End If
                End If


            End If

            '*** TXT end
        End If


        ' Reached only when the writing pass has run over all rows; it allows the rename in
        ' CleanUp.
        bImported = True

' Entries in mLogCol that start with the added text are placed ahead of the row messages, with the
' leading line break removed.
NextFile:
        mStr = ""
        For Each mLog In mLogCol
            If Left(mLog, Len(SStr(UIStrings.safStrings.str_Added))) = SStr(UIStrings.safStrings.str_Added) Then 'Read
                mStr = mStr & vbCrLf & mLog
            End If
        Next
        If mStr <> "" Then
            If Left(mStr, 2) = vbCrLf Then
                mStr = Mid(mStr, 3)
            End If

            sMessages = mStr & vbCrLf & sMessages
        End If
        ' ErrDesc is normally empty here, because reaching NextFile means no runtime error jumped
        ' away.
        sErr = sMessages
        ErrDesc = Err.Description
        On Error Resume Next
        ' With no messages at all, the user gets only a notice that there are no correct rows.
        If Trim(sMessages) = "" Then
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, AS_NOTIFY_STATUS_TEXT, " ", Nothing)
                Call mCallback.MsgBox(124, SStr(UIStrings.safStrings.str_ErrNoCorrectRows), SAFMsgBoxStyle.safOKOnly, "", "", 0)
            End If

        Else
            ' The report goes next to the source with its last three characters replaced, so
            ' data.txt gives data.err. StreamWriter overwrites an existing file.
            Dim wStream As StreamWriter = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")
            wStream.WriteLine("****** Errors " & Today() & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & ErrDesc)

            wStream.Close()
            ' The dialog appears only after a writing pass. When the user declined at the
            ' question, bFirstScan is still True, so only the file is written.
            If Not mCallback Is Nothing And Not bFirstScan Then
                Call mCallback.Notify(124, AS_NOTIFY_STATUS_TEXT, " ", Nothing)

                Call mCallback.Notify(124, enuSAFNotifies.safGAUGETERMINATED, "", Nothing)

                Dim Result As frmImpMessagesBase = New frmImpMessagesBase
                Result.Messages = sMessages
                Result.ShowDialog()
                Result.Dispose()
                Result = Nothing

            End If

        End If
        ' Clearing sErr makes the fall-through into Err_Out write and show nothing.
        sErr = ""

Err_Out:
        ' Reached by a runtime error, by an explicit GoTo with sErr set to the failing stage, or
        ' by falling through with sErr empty.
        ErrDesc = Err.Description
        On Error Resume Next
        If sErr <> "" Then
            Dim errStream As StreamWriter = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")
            errStream.WriteLine("****** Errors " & Today() & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & ErrDesc)
            errStream.Close()
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, AS_NOTIFY_STATUS_TEXT, " ", Nothing)
                Call mCallback.MsgBox(124, sErr & vbCrLf & ErrDesc, SAFMsgBoxStyle.saExclamation, "", "", 0)
            End If
        End If
CleanUp:
        On Error Resume Next
        objParams = Nothing
        ' mOLEConn is Nothing for text files and when its creation failed. It is tested rather than
        ' left to Resume Next, which does not cover an error raised while Err_Out is handling another.
        If Not mOLEConn Is Nothing Then mOLEConn.Close()

        ' Renaming appends .old, so data.txt becomes data.txt.old. That name matches no accepted
        ' extension, and a file already ending in .old is not renamed again.
        If Not Right(FileName, 4) = ".old" And bImported Then
            Rename(FileName, FileName & ".old")
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Loads the current row into the m-fields and checks it. It returns an empty string when the
    ''' row can be saved, a localized message for a missing date, document number, article or
    ''' amount, or IncorrectInvoice for an empty text line or an unexpected error.
    ''' </summary>
    Private Function CheckRowData() As String
        CheckRowData = ""
        ' Every field is reset first so that a value from the previous row never survives a
        ' missing column.
        mWorker = ""
        mProject = ""
        mDocDate = Date.FromOADate(0)
        mDealDate = Date.FromOADate(0)
        mAccount = ""
        mDocNo = ""
        mDescription = ""
        mDepartment = ""
        mAmount = 0
        mArticle = ""
        mRAccount = ""
        mRDepartment = ""
        On Error GoTo IncorrectInvoice
        Dim CurrentRowArr() As String
        If mUseADO Then

            With mCurrentRow
                ' Resume Next lets a missing column or an unconvertible value keep its default.
                ' For example, a non-numeric Summa leaves mAmount at 0, which is then reported as
                ' an empty amount.
                On Error Resume Next

                mDepartment = FieldToText(.Item("Yksus"))
                mWorker = FieldToText(.Item("Teostaja"))
                mProject = FieldToText(.Item("Projekt"))
                mDocDate = If(IsDate(.Item("VormKuup")), CDate(.Item("VormKuup")), Date.FromOADate(0))
                mDealDate = If(IsDate(.Item("Kuupaev")), CDate(.Item("Kuupaev")), Date.FromOADate(0))
                mAccount = FieldToText(.Item("Konto"))
                mDocNo = FieldToText(.Item("DokNr"))
                mDescription = FieldToText(.Item("Vali"))
                mAmount = CDec(.Item("Summa"))
                mArticle = FieldToText(.Item("Artikkel"))
                mRDepartment = FieldToText(.Item("ArtKoht"))
                mRAccount = FieldToText(.Item("ArtKonto"))
                On Error GoTo IncorrectInvoice
            End With
        Else
            ' An empty line, such as the one after a final line break, is passed over silently.
            If mFileRow = "" Then
                GoTo IncorrectInvoice
            End If
            On Error Resume Next
            CurrentRowArr = Split(mFileRow, ";")

            ' A line with more or fewer fields than the header is rejected, so a header of 12
            ' names needs exactly 11 semicolons.
            If UBound(CurrentRowArr) + 1 <> mFields.Count Then
                CheckRowData = SStr(UIStrings.safStrings.str_ErrInvalidBounds) 'Errors in Bounds
                Exit Function
            End If

            ' Each Item call finds the column position by name. A column missing from the header
            ' raises an error, and Resume Next leaves that field at its default.
            mDepartment = FieldToText(CurrentRowArr(mFields.Item("Yksus")))
            mWorker = FieldToText(CurrentRowArr(mFields.Item("Teostaja")))
            mProject = FieldToText(CurrentRowArr(mFields.Item("Projekt")))
            mDocDate = If(IsDate(CurrentRowArr(mFields.Item("VormKuup"))), CDate(CurrentRowArr(mFields.Item("VormKuup"))), Date.FromOADate(0))
            mDealDate = If(IsDate(CurrentRowArr(mFields.Item("Kuupaev"))), CDate(CurrentRowArr(mFields.Item("Kuupaev"))), Date.FromOADate(0))
            mAccount = FieldToText(CurrentRowArr(mFields.Item("Konto")))
            mDocNo = FieldToText(CurrentRowArr(mFields.Item("DokNr")))
            mDescription = FieldToText(CurrentRowArr(mFields.Item("Vali")))
            mAmount = CDec(CurrentRowArr(mFields.Item("Summa")))
            mArticle = FieldToText(CurrentRowArr(mFields.Item("Artikkel")))
            mRDepartment = FieldToText(CurrentRowArr(mFields.Item("ArtKoht")))
            mRAccount = FieldToText(CurrentRowArr(mFields.Item("ArtKonto")))
            On Error GoTo IncorrectInvoice

        End If
        ' If only one of the two dates was read, it is copied to the other. If both are missing,
        ' both stay empty and the row fails the date check.
        If CLng(mDealDate.ToOADate) = 0 Then
            mDealDate = mDocDate
        ElseIf CLng(mDocDate.ToOADate) = 0 Then
            mDocDate = mDealDate
        End If

        ' Checks run in this order, and only the first failure is reported.
        If CLng(mDocDate.ToOADate) = 0 Then
            CheckRowData = SStr(UIStrings.safStrings.str_ErrDocDate) 'Document date can not be empty

        ElseIf mDocNo = "" Then
            CheckRowData = SStr(UIStrings.safStrings.str_ErrDocNoEmpty) 'Doc number can not be empty

        ElseIf mArticle = "" Then
            CheckRowData = SStr(UIStrings.safStrings.str_ErrArticleCode) 'Article - strange value

        ElseIf mAmount = 0 Then
            CheckRowData = SStr(UIStrings.safStrings.str_ErrAmountIsEmpty) 'Amount is empty

        End If
        Exit Function
IncorrectInvoice:
        CheckRowData = "IncorrectInvoice"
    End Function

    ''' <summary>
    ''' Called once per valid row in both passes. In the checking pass it only resolves codes,
    ''' logging the missing ones, and returns FirstScanOK!. In the writing pass it opens or reuses
    ''' the header for the row's key, inserts one row and returns OK!, the skipped text, Canceled or
    ''' an error message.
    ''' </summary>
    Private Function SaveRecord() As String
        Dim strSQL As String
        Dim mFilter As String
        Dim fParams As ISAFParams
        Dim ArtID As Integer
        Dim DepartmentID As Integer
        Dim RDepartmentID As Integer
        Dim AccountID As Integer
        Dim RAccountID As Integer
        Dim ProjectID As Integer
        Dim WorkerID As Integer
        Dim bOK As Boolean
        Dim bExecuted As Boolean
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim BDParams As ISAFParams

        '*** Check if invoice doc exists only for a first line
        If mLastDocStr <> CStr(mDocDate) & CStr(mDealDate) & mDocNo & mDescription Then
            bSkipped = False

            ' When the key changes, the previous document is completed with AfterUpdate before the
            ' next header is opened.
            If Not bFirstScan Then
                If mLastDocStr <> "" And Not mInvoice Is Nothing Then
                    If Not mInvoice.EOF And Not mInvoice.BOF Then
                        fParams = mSAFConnect.Parent.newISAFParams
                        Call set_ParamsValue(fParams, New String() {"ID", "1"}, mInvoice.Field("ID"))
                        mInvoice.Execute("AfterUpdate", fParams, 0)
                        fParams = Nothing
                        mInvoice = Nothing
                    End If
                End If
            End If

            On Error Resume Next
            If Not bFirstScan Then
                ' The key is stored only in the writing pass. The first pass enters this block on
                ' every row and jumps to CONTINUE_ROWS, so the first row of the second pass always
                ' opens a document.
                mLastDocStr = CStr(mDocDate) & CStr(mDealDate) & mDocNo & mDescription

            End If
            If bFirstScan Then GoTo CONTINUE_ROWS
            ' Existing documents are matched by source document number and deal date only. Single
            ' quotes in the number are doubled, so A'1 becomes A''1.
            mFilter = "Sourcedocno='" & Replace(mDocNo, "'", "''") & "' and dealdate=" & SQLDate(CStr(mDealDate), False, False)
            mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", mFilter, "", SAFRecordSetType.AS_REC_FORWARD_INSERT)

            If Not mInvoice.EOF Then
                ' The prompt appears while no "all" answer is remembered. Its default follows the
                ' last single answer, or Skip when there is none.
                If eAction = eActions.eNoAction Or eAction = eActions.eAdd Or eAction = eActions.eSkip Then
                    '*** Do 2 things - Inform user and if the user had not remembered his action then ask what he wants
                    BDParams = mSAFConnect.Parent.newISAFParams
                    Call set_ParamsValue(BDParams, New String() {"SourceDocNo"}, CStr(mDocNo))
                    Call set_ParamsValue(BDParams, New String() {"SourceDocNo", "ReadOnly"}, True)
                    Call set_ParamsValue(BDParams, New String() {"DealDate"}, CStr(mDealDate))
                    Call set_ParamsValue(BDParams, New String() {"DealDate", "ReadOnly"}, True)
                    Call set_ParamsValue(BDParams, New String() {"Action"}, New Object() {SStr(UIStrings.safStrings.str_Add), SStr(UIStrings.safStrings.str_AddAll), SStr(UIStrings.safStrings.str_Skip), SStr(UIStrings.safStrings.str_SkipAll)})
                    Call set_ParamsValue(BDParams, New String() {"Action", "selectonly"}, True)
                    If eAction = eActions.eNoAction Then
                        Call set_ParamsValue(BDParams, New String() {"Action", "DefaultValue"}, SStr(UIStrings.safStrings.str_Skip))

                    ElseIf eAction = eActions.eAdd Then
                        Call set_ParamsValue(BDParams, New String() {"Action", "DefaultValue"}, SStr(UIStrings.safStrings.str_Add))

                    ElseIf eAction = eActions.eSkip Then
                        Call set_ParamsValue(BDParams, New String() {"Action", "DefaultValue"}, SStr(UIStrings.safStrings.str_Skip))

                    End If
                    bOK = mCallback.InputBox(1, BDParams, SAFMsgBoxStyle.saOKCancel, SStr(UIStrings.safStrings.str_DocumentExists)) 'Dokument on juba olemas. Mida tehakse?
                    ' Cancel marks the row Canceled, which makes ImportData stop the file without
                    ' renaming it.
                    If Not bOK Then
                        bNeedCancel = True
                        SaveRecord = "Canceled"
                        GoTo CleanUp
                    Else

                        ' Add keeps the found recordset and adds a new header to it at
                        ' InsertInvoice. Skip, Skip all and any other value mark the document
                        ' skipped.
                        Select Case Convert.ToString(get_ParamsValue(BDParams, New String() {"Action"}))
                            Case SStr(UIStrings.safStrings.str_Add)
                                eAction = eActions.eAdd

                            Case SStr(UIStrings.safStrings.str_AddAll)
                                eAction = eActions.eAddAll

                            Case SStr(UIStrings.safStrings.str_Skip)
                                eAction = eActions.eSkip
                                bSkipped = True
                                GoTo SkipRecord

                            Case SStr(UIStrings.safStrings.str_SkipAll)
                                eAction = eActions.eSkipAll
                                bSkipped = True
                                GoTo SkipRecord
                            Case Else
                                eAction = eActions.eSkipAll
                                bSkipped = True
                                GoTo SkipRecord
                        End Select

                    End If
                Else
                    ' With Add all, a fresh empty recordset is opened and a new header is inserted
                    ' regardless of the existing one. With Skip all, the document is skipped
                    ' without asking.
                    If eAction = eActions.eAddAll Then
                        mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
                        GoTo InsertInvoice
                    ElseIf eAction = eActions.eSkipAll Then
                        bSkipped = True
                        GoTo SkipRecord
                    End If


                End If


            Else
                ' No match: the filter 0=1 opens an empty recordset that is used only to insert
                ' the new header.
                mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)

            End If

InsertInvoice:
            With mInvoice
                ' Logging is turned off for the insert and turned on again on both the success and
                ' failure paths.
                .Execute("DisableLogging", Nothing, 0)
                .AddNew()
                .Field("IDSAFUser") = mSAFConnect.UserID
                .Field("IDGRDocType") = mDocTypeID
                .Field("IDGRDocSeries") = mDocSeriesID
                .Field("SourceDocNo") = mDocNo
                .Field("DocDate") = mDocDate
                .Field("DealDate") = mDealDate
                .Field("Explanation") = mDescription
                .Update()
                ' IsValid tells whether Update stored the header; its ID is used by every row
                ' inserted under this document.
                If .IsValid Then
                    ' A creation log entry is written only when GetAudit returns eSAFAuditAdd.
                    If mSAFConnect.GetAudit(0, "Document", mDocName, 0, LogActionEnum.eSAFAuditAdd) = LogActionEnum.eSAFAuditAdd Then
                        mSAFConnect.WriteLog(AS_LOG_CREATE, mDocName, CInt(.Field("ID")), mDocName & " Added ID:" & CStr(.Field("ID")) & vbCrLf & "From: PDIMPORT", "", 0)
                    End If

                Else
                    ' The recordset's error text becomes the row message.
                    SaveRecord = Convert.ToString(.Attributes(ISAFObjectAttributeEnum.AS_ATTR_ERRORSTR))
                    ' The next row of this document tries the header again instead of writing
                    ' under the one that failed.
                    mLastDocStr = ""
                    .Execute("EnableLogging", Nothing, 0)
                    GoTo CleanUp
                End If
                .Execute("EnableLogging", Nothing, 0)
            End With
        End If

        ' Rows after the first of a skipped document arrive here with bSkipped still True and are
        ' skipped too.
        If bSkipped Then
            GoTo SkipRecord
        End If

' The checking pass jumps here directly, so codes are resolved on every row of that pass.
CONTINUE_ROWS:
        AccountID = 0
        DepartmentID = 0
        ProjectID = 0
        WorkerID = 0
        On Error Resume Next
        ' A code not yet in its dictionary makes the indexer raise KeyNotFoundException. Resume
        ' Next leaves the ID at 0, which sends the code to GetRegisterID below.
        ArtID = gArticleIDColl(mArticle)  'ID of imported row
        If mAccount <> "" Then AccountID = gAccountIDColl(mAccount) 'ID of imported row
        If mProject <> "" Then ProjectID = gProjectIDColl(mProject) 'ID of imported row
        If mDepartment <> "" Then DepartmentID = gDepartmentIDColl(mDepartment) 'ID of imported row
        If mWorker <> "" Then WorkerID = gWorkerIDColl(mWorker)  'ID of imported row
        If mRDepartment <> "" Then RDepartmentID = gDepartmentIDColl(mRDepartment) 'ID of imported row
        If mRAccount <> "" Then RAccountID = gAccountIDColl(mRAccount) 'ID of imported row

        On Error Resume Next
        ' A code found in the register is added to its dictionary so that later rows skip the
        ' lookup. In the checking pass a missing code is logged and checking goes on, so one row
        ' can log several codes; in the writing pass the first missing code ends the row with that
        ' message.
        If ArtID = 0 Then
            ArtID = GetRegisterID("GRArticle", mArticle, "ExportCode", False, "")
            If ArtID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mArticle 'Add article
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mArticle 'Add article
                    GoTo CleanUp
                End If
            Else
                gArticleIDColl.Add(mArticle, ArtID)
            End If
        End If


        ' Accounts and employees are looked up with True as the fourth argument and reported with
        ' the missing text. Articles, projects and departments use False and the add text.
        If AccountID = 0 And mAccount <> "" Then
            AccountID = GetRegisterID("BRAccount", mAccount, "ExportCode", True, "")
            If AccountID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mAccount

                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mAccount
                    GoTo CleanUp
                End If
            Else
                gAccountIDColl.Add(mAccount, AccountID)
            End If
        End If

        If WorkerID = 0 And mWorker <> "" Then
            WorkerID = GetRegisterID("EREMPLOYEE", mWorker, "ExportCode", True, "")
            If WorkerID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mWorker

                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("EREMPLOYEE", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mWorker
                    GoTo CleanUp
                End If

            Else
                gWorkerIDColl.Add(mWorker, WorkerID)
            End If
        End If


        If ProjectID = 0 And mProject <> "" Then

            ProjectID = GetRegisterID("GRProject", mProject, "ExportCode", False, "")
            If ProjectID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mProject

                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRProject", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mProject
                    GoTo CleanUp

                End If

            Else
                gProjectIDColl.Add(mProject, ProjectID)

            End If

        End If


        If DepartmentID = 0 And mDepartment <> "" Then
            DepartmentID = GetRegisterID("GRDepartment", mDepartment, "ExportCode", False, "")
            If DepartmentID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mDepartment
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mDepartment
                    GoTo CleanUp

                End If
            Else
                gDepartmentIDColl.Add(mDepartment, DepartmentID)

            End If
        End If

        ' The R-department and R-account are resolved like the department and account, but they
        ' are stored on the opposite side of the row.
        If RDepartmentID = 0 And mRDepartment <> "" Then
            RDepartmentID = GetRegisterID("GRDepartment", mRDepartment, "ExportCode", False, "")
            If RDepartmentID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mRDepartment
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrAdd) & " " & mSAFConnect.Parent.Translate("GRDepartment", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mRDepartment
                    GoTo CleanUp
                End If
            Else
                gDepartmentIDColl.Add(mRDepartment, RDepartmentID)

            End If
        End If

        If RAccountID = 0 And mRAccount <> "" Then
            RAccountID = GetRegisterID("BRAccount", mRAccount, "ExportCode", True, "")
            If RAccountID = 0 Then
                If bFirstScan Then
                    mStr = SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mRAccount
                    mLogCol.Add(mStr)
                Else
                    SaveRecord = SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate("BRAccount", SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mRAccount
                    GoTo CleanUp
                End If
            Else
                gAccountIDColl.Add(mRAccount, RAccountID)

            End If
        End If

        ' The checking pass stops before any SQL is built.
        If bFirstScan Then GoTo FirstScanOK


        ' Type M puts mAccount and mDepartment in the D-side columns and mRAccount and
        ' mRDepartment in the C-side columns; type O swaps them. The project ID fills both project
        ' columns, and zero IDs are written as NULL.
        If bMType Then
            ' The row is inserted through a SELECT from GRArticle filtered on ArtID, so it is
            ' stored only when that article ID exists. strFields and strValues are empty here and
            ' add no columns.
            strSQL = "INSERT INTO " & mDocName & "Row (Amount, IDGRArticle, IDD_Account, ID" &
                mDocName & ", IDD_GRDepartment, IDD_GRProject, IDWorker, IDC_Account, IDC_GRProject, IDC_GRDepartment " & strFields & " )  SELECT " &
                SQLDouble(mAmount) & ",A.ID, " & If(AccountID = 0, "NULL", CStr(AccountID)) & ", " & CStr(mInvoice.Field("ID")) & ", " & If(DepartmentID = 0, "NULL", CStr(DepartmentID)) & ", " & If(ProjectID = 0, "NULL", CStr(ProjectID)) & _
                ", " & If(WorkerID = 0, "NULL", CStr(WorkerID)) & ", " & If(RAccountID = 0, "NULL", CStr(RAccountID)) & ", " & If(ProjectID = 0, "NULL", CStr(ProjectID)) & ", " & If(RDepartmentID = 0, "NULL", CStr(RDepartmentID)) & strValues & " FROM GRArticle A WHERE A.ID=" & ArtID
        Else
            strSQL = "INSERT INTO " & mDocName & "Row (Amount, IDGRArticle, IDC_Account, ID" &
                mDocName & ", IDC_GRDepartment, IDD_GRProject, IDWorker, IDD_Account, IDC_GRProject, IDD_GRDepartment " & strFields & " )  SELECT " &
                SQLDouble(mAmount) & ",A.ID, " & If(AccountID = 0, "NULL", CStr(AccountID)) & ", " & CStr(mInvoice.Field("ID")) & ", " & If(DepartmentID = 0, "NULL", CStr(DepartmentID)) & ", " & If(ProjectID = 0, "NULL", CStr(ProjectID)) & _
                ", " & If(WorkerID = 0, "NULL", CStr(WorkerID)) & ", " & If(RAccountID = 0, "NULL", CStr(RAccountID)) & ", " & If(ProjectID = 0, "NULL", CStr(ProjectID)) & ", " & If(RDepartmentID = 0, "NULL", CStr(RDepartmentID)) & strValues & " FROM GRArticle A WHERE A.ID=" & ArtID
        End If
        ' A False return from ExecuteSQL ends at CleanUp, which reports the generic insert error.
        bExecuted = mSAFConnect.ExecuteSQL(strSQL, AS_SQL_NOLOG)
        If Not bExecuted Then GoTo CleanUp
        SaveRecord = "OK!"
        Exit Function

FirstScanOK:

        SaveRecord = "FirstScanOK!"
        Exit Function


' Clearing mInvoice keeps the skipped document from getting AfterUpdate when its key ends.
SkipRecord:
        mInvoice = Nothing
        SaveRecord = SStr(UIStrings.safStrings.str_Skipped)
        Exit Function
' Every error path lands here. A message that is already set is kept; otherwise the generic insert
' error is returned.
CleanUp:
        fParams = Nothing

        If SaveRecord = "" Then
            SaveRecord = SStr(UIStrings.safStrings.str_ErrInsertRecord)
        End If

    End Function

    ''' <summary>
    ''' The body is empty, so the call returns Nothing.
    ''' </summary>
    Public Function ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements ISAFImportExportNET.ExportData

    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode

    ''' <summary>
    ''' The body is empty, so the call returns False.
    ''' </summary>
    Public Function SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

    ''' <summary>
    ''' Holds the plug-in properties the host reads. Class_Initialize creates them with the
    ''' NeedLicense entry.
    ''' </summary>
    Private Property Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Set(Value As ISAFParams)
            mProperties = Value
        End Set
        Get
            Return mProperties
        End Get

    End Property
    ''' <summary>
    ''' Builds the property set and the five case-insensitive code-to-ID dictionaries. They are
    ''' created once per instance, so codes resolved in one file stay known for later files imported
    ''' by the same instance.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()
        ' NeedLicense is set to the combined required, auto-update, visible and do-not-add
        ' attributes.
        Call set_ParamsValue(mProperties, New String() {"NeedLicense"}, SAFServerAttributeEnum.AS_ATTR_REQUIRED Or SAFServerAttributeEnum.AS_ATTR_AUTOUPDATE Or SAFServerAttributeEnum.AS_ATTR_VISIBLE Or SAFServerAttributeEnum.AS_ATTR_DONOTADD)
        gArticleIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gDepartmentIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gAccountIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gWorkerIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gProjectIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    End Sub
    ''' <summary>
    ''' .NET does not call Class_Initialize by itself, so the constructor calls it.
    ''' </summary>
    Public Sub New()
        Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

End Class
