Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.OleDb
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.ServFunctions
Imports System.IO
''' <summary>
''' Importer for the 5.2 decode entry. It keeps the OleDb connection state, the current row and the
''' host callback between calls.
''' </summary>
Public Class Desif52
    Implements ISAFImportExportNET

    Dim mOleDataAdapter As OleDbDataAdapter
    Dim DT As DataTable
    Dim mCurrentRow As DataRow
    Dim mOLEConn As OleDbConnection
    Dim mOLECommand As OleDbCommand
    Dim mCallback As ISAFCallback
    Dim mProperties As ISAFParams

    Dim mFileRow As String
    Dim mDocTypeID As Integer
    Dim mDocSeriesID As Integer

    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return UIStrings.SStr(UIStrings.safStrings.str_DBFFileMask, "", "")
        End Get
    End Property

    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return mProperties
        End Get
        Set(value As ISAFParams)
            mProperties = value
        End Set
    End Property

    Private Sub Class_Initialize()

        ' The constructor creates the params object, so the Properties getter never returns
        ' Nothing before the host sets it.
        mProperties = VB6Helper.VB6Helper.CreateParams
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    Public Function ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements ISAFImportExportNET.ExportData
    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode

    Public Function SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
    End Function

    ''' <summary>
    ''' Returns True only when the column exists. A missing column with pDispError set reports
    ''' through mCallback, so Callback must already be assigned.
    ''' </summary>
    Private Function CheckField(pDT As DataTable, pFieldName As String, Optional pDispError As Boolean = True) As Boolean
        If Not pDT.Columns.Contains(pFieldName) Then
            If pDispError Then
                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrInvalidTableFormat), SAFMsgBoxStyle.SAFOKOnly, "", "", 0)
            End If
            CheckField = False
        Else
            CheckField = True
        End If
    End Function

    ''' <summary>
    ''' Lists up to 10 codes from the current record onward and moves ob forward by that many. For
    ''' Code "X1" with records A and B, it returns "'X1' A,B". It returns "" when ob is already at
    ''' EOF.
    ''' </summary>
    Private Function CheckCode(ob As ISAFObject, Code As String) As String
        Dim i As Integer
        CheckCode = ""
        With ob
            If Not .EOF Then
                CheckCode = "'" & Code & "' "
                For i = 1 To 10
                    If .EOF Then Exit For
                    CheckCode = CheckCode & CStr(.Field("Code")) & ","
                    .NextRec()
                Next
                ' At least one code was appended because ob was not at EOF, so this only drops the
                ' trailing comma.
                CheckCode = Left(CheckCode, Len(CheckCode) - 1)
                ' Appends "..." only when records remain after ten. Exactly ten records end at EOF
                ' and get no dots.
                If Not .EOF Then
                    CheckCode = CheckCode & "..."
                End If
            End If
        End With
    End Function

    ''' <summary>
    ''' Decodes a 5.2 booking file K*.dbf into booking orders in two passes. The first pass reads
    ''' every row and looks up each code column of ProjMap by ExportCode in its register; a code
    ''' that no record or several records carry is collected in mLogCol. After the user's answer the
    ''' second pass writes the booking orders and their rows. It always returns Nothing; results go
    ''' to the .err file and the dialogs.
    ''' </summary>
    Private Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        ' sErr holds the message reported at Err_Out; sRowMessage is the current row's result.
        Dim sErr As String = ""
        Dim sRowMessage As String
        Dim mCodeErr As String
        Dim sMessages As String = ""
        Dim ErrDesc As String
        Dim mDir As String
        Dim mFile As String
        Dim mDocName As String = "BDBookingO"
        Dim mLog As String
        Dim mColumn As String
        Dim RowCount As Integer
        Dim R As Integer
        Dim i As Integer
        Dim bImported As Boolean
        Dim bFirstScan As Boolean
        Dim ProjMap(6) As ProjMapStruct
        Dim mCodes(6) As String
        Dim mIDs(6) As Integer
        Dim CodeIDColl As New Dictionary(Of String, Integer)
        Dim ob As ISAFObject
        Dim mInvoice As ISAFObject = Nothing
        Dim mDocDate As Date
        Dim mDealDate As Date
        Dim mDocNo As String = ""
        Dim mDescription As String = ""
        Dim mAmount As Decimal
        Dim mLastDocStr As String = ""
        Dim mDocErr As String = ""
        Dim strSQL As String
        Dim strFields As String
        Dim strValues As String

        On Error GoTo Err_Out
        mSAFConnect = SAFConnect

        If mSAFConnect Is Nothing Then
            Return Nothing
        End If

        ' The default unit is looked up as in BDImport: by SAFINDEX first, then by code "tk", then
        ' by "-". If none exists, the import stops.
        ob = mSAFConnect.Parent.InitObject("Select ID from GRUnit where SAFINDEX='SAFTk'", "", "", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
        If ob.EOF Then
            ob = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='tk'", "", "", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
        End If
        If ob.EOF Then
            ob = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='-'", "", "", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
        End If
        If ob.EOF Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrUnit), SAFMsgBoxStyle.saExclamation, "", "", 0)
            GoTo Err_Out
        End If
        mDefaultIDGRUnit = ob.Field("ID")
        ob = Nothing
        mSAFServer = mSAFConnect.Parent

        ' One entry per code column of the file. P_DEST_FIELD is the row field it fills; for a
        ' debit/credit pair it is the name after the IDD_/IDC_ prefix and both sides get the ID.
        ' As in BDImport's type M, Konto and Yksus are the debit side, ArtKonto and ArtKoht the
        ' credit side, and the project goes to both sides. BDImport puts none of them on the
        ' document header, so no entry sets P_IN_GDOCUMENT.
        With ProjMap(0) : .P_TABLE = "BRAccount" : .P_SOURCE_FIELD = "Konto" : .P_DEST_FIELD = "IDD_Account" : .P_IN_ROWS = True : End With
        With ProjMap(1) : .P_TABLE = "BRAccount" : .P_SOURCE_FIELD = "ArtKonto" : .P_DEST_FIELD = "IDC_Account" : .P_IN_ROWS = True : End With
        With ProjMap(2) : .P_TABLE = "GRDepartment" : .P_SOURCE_FIELD = "Yksus" : .P_DEST_FIELD = "IDD_GRDepartment" : .P_IN_ROWS = True : End With
        With ProjMap(3) : .P_TABLE = "GRDepartment" : .P_SOURCE_FIELD = "ArtKoht" : .P_DEST_FIELD = "IDC_GRDepartment" : .P_IN_ROWS = True : End With
        With ProjMap(4) : .P_TABLE = "GRProject" : .P_SOURCE_FIELD = "Projekt" : .P_DEST_FIELD = "GRProject" : .P_IS_DEBIT_CREDIT = True : .P_IN_ROWS = True : End With
        With ProjMap(5) : .P_TABLE = "EREMPLOYEE" : .P_SOURCE_FIELD = "Teostaja" : .P_DEST_FIELD = "IDWorker" : .P_IN_ROWS = True : End With
        With ProjMap(6) : .P_TABLE = "GRArticle" : .P_SOURCE_FIELD = "Artikkel" : .P_DEST_FIELD = "IDGRArticle" : .P_IN_ROWS = True : End With

        ' sErr is set before each stage, so a runtime error that jumps to Err_Out is reported with
        ' the text of the stage that failed.
        sErr = UIStrings.SStr(UIStrings.safStrings.str_ErrOpenFile)
        ' This file has no Option Compare Text, so the extension is compared in lower case.
        If LCase(Right(FileName, 4)) <> ".dbf" Then GoTo Err_Out
        mOLEConn = New OleDbConnection
        ' FileName must contain a backslash. Without one, Left gets a negative length and the error
        ' handler takes over.
        mDir = Left(FileName, InStrRev(FileName, "\") - 1)
        mFile = Right(FileName, Len(FileName) - Len(mDir) - 1)
        mFile = Left(mFile, Len(mFile) - 4)
        ' The folder is the data source and the file name without .dbf is the table name.
        mOLEConn.ConnectionString = "Provider=VFPOLEDB.1;Data Source=" + mDir
        mOLEConn.Open()
        mOLECommand = New OleDbCommand("select * from " & mFile, mOLEConn)
        mOleDataAdapter = New OleDbDataAdapter(mOLECommand)
        DT = New DataTable
        mOleDataAdapter.Fill(DT)
        If DT.Rows.Count = 0 Then GoTo Err_Out
        RowCount = DT.Rows.Count

        ' Every column read below must be in the file. CheckField shows its own message for the
        ' first one missing, and the import stops without writing anything.
        For Each mColumn In New String() {"VormKuup", "Kuupaev", "DokNr", "Vali", "Summa"}
            If Not CheckField(DT, mColumn) Then GoTo CleanUp
        Next
        For i = 0 To UBound(ProjMap)
            If Not CheckField(DT, ProjMap(i).P_SOURCE_FIELD) Then GoTo CleanUp
        Next

        ' A value of 0 means the option is not set for this user.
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
            ' Two ticks per row for the two passes plus two extra.
            Call mCallback.Notify(124, AS_NOTIFY_INIT_BAR, "", RowCount * 2 + 2)
            Call mCallback.Notify(124, AS_NOTIFY_UPDATE_BAR, "", Nothing)
        End If

        sErr = UIStrings.SStr(UIStrings.safStrings.str_ErrDataError)

        bFirstScan = True
        mLogCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

FirstScan:
        For R = 0 To RowCount - 1
            mCurrentRow = DT.Rows(R)
            sRowMessage = ""
            ' OADate 0 is the "no date" marker, so an empty or invalid date fails the check below.
            mDocDate = Date.FromOADate(0)
            mDealDate = Date.FromOADate(0)
            mDocNo = ""
            mDescription = ""
            mAmount = 0
            With mCurrentRow
                On Error Resume Next
                If IsDate(.Item("VormKuup")) Then mDocDate = CDate(.Item("VormKuup"))
                If IsDate(.Item("Kuupaev")) Then mDealDate = CDate(.Item("Kuupaev"))
                mDocNo = FieldToText(.Item("DokNr"))
                mDescription = FieldToText(.Item("Vali"))
                mAmount = CDec(.Item("Summa"))
                For i = 0 To UBound(ProjMap)
                    mCodes(i) = FieldToText(.Item(ProjMap(i).P_SOURCE_FIELD))
                Next
                On Error GoTo Err_Out
            End With

            ' If only one of the two dates is given, it fills in the other.
            If CLng(mDealDate.ToOADate) = 0 Then
                mDealDate = mDocDate
            ElseIf CLng(mDocDate.ToOADate) = 0 Then
                mDocDate = mDealDate
            End If

            If CLng(mDocDate.ToOADate) = 0 Then
                sRowMessage = UIStrings.SStr(UIStrings.safStrings.str_ErrDocDate)
            ElseIf mDocNo = "" Then
                sRowMessage = UIStrings.SStr(UIStrings.safStrings.str_ErrDocNoEmpty)
            ElseIf mAmount = 0 Then
                sRowMessage = UIStrings.SStr(UIStrings.safStrings.str_ErrAmountIsEmpty)
            End If

            ' The decode: an empty code stays 0 and is written as NULL. A code found once is kept
            ' in CodeIDColl, so the second pass does not query it again.
            If sRowMessage = "" Then
                For i = 0 To UBound(ProjMap)
                    mIDs(i) = 0
                    If mCodes(i) <> "" Then
                        If CodeIDColl.ContainsKey(ProjMap(i).P_TABLE & vbTab & mCodes(i)) Then
                            mIDs(i) = CodeIDColl(ProjMap(i).P_TABLE & vbTab & mCodes(i))
                        Else
                            mCodeErr = ""
                            ob = mSAFConnect.Parent.InitObject("select ID, Code from " & ProjMap(i).P_TABLE & " where ExportCode='" & Replace(mCodes(i), "'", "''") & "'", , , , SAFRecordSetType.astConfig)
                            If ob.EOF Then
                                mCodeErr = UIStrings.SStr(UIStrings.safStrings.str_ErrMissing) & " " & mSAFConnect.Parent.Translate(ProjMap(i).P_TABLE, SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & mCodes(i)
                            Else
                                mIDs(i) = CInt(ob.Field("ID"))
                                ob.NextRec()
                                If ob.EOF Then
                                    CodeIDColl.Add(ProjMap(i).P_TABLE & vbTab & mCodes(i), mIDs(i))
                                Else
                                    ' Several records carry the code, so none of them is taken.
                                    ' The query is opened again, so CheckCode lists them from the
                                    ' first.
                                    mIDs(i) = 0
                                    ob = mSAFConnect.Parent.InitObject("select ID, Code from " & ProjMap(i).P_TABLE & " where ExportCode='" & Replace(mCodes(i), "'", "''") & "'", , , , SAFRecordSetType.astConfig)
                                    mCodeErr = UIStrings.SStr(UIStrings.safStrings.str_ErrSeveralCodes) & " " & mSAFConnect.Parent.Translate(ProjMap(i).P_TABLE, SAFLanguageEnum.AS_LANG_NATIONAL, SAFLanguageEnum.AS_LANG_USER) & ": " & CheckCode(ob, mCodes(i))
                                End If
                            End If
                            ob = Nothing
                            If mCodeErr <> "" Then
                                If bFirstScan Then
                                    ' The set ignores duplicates, so a code used on many rows is
                                    ' listed once.
                                    mLogCol.Add(mCodeErr)
                                ElseIf sRowMessage = "" Then
                                    ' In the second pass the row is not written and its result is
                                    ' its first code that could not be decoded.
                                    sRowMessage = mCodeErr
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            If Not bFirstScan Then
                If sRowMessage = "" Then
                    ' A new booking order starts when the date, deal date, number or description
                    ' changes. The previous one gets its AfterUpdate first.
                    If mLastDocStr <> CStr(mDocDate) & CStr(mDealDate) & mDocNo & mDescription Then
                        AfterUpdate(mInvoice)
                        mLastDocStr = CStr(mDocDate) & CStr(mDealDate) & mDocNo & mDescription

                        ' The "0=1" filter opens an empty recordset used only to insert the
                        ' document.
                        mInvoice = mSAFConnect.Parent.InitObject(mDocName, "", "0=1", "", SAFRecordSetType.AS_REC_FORWARD_INSERT)
                        With mInvoice
                            .Execute("DisableLogging", Nothing, 0)
                            .AddNew()
                            .Field("IDSAFUser") = mSAFConnect.UserID
                            .Field("IDGRDocType") = mDocTypeID
                            .Field("IDGRDocSeries") = mDocSeriesID
                            .Field("SourceDocNo") = mDocNo
                            .Field("DocDate") = mDocDate
                            .Field("DealDate") = mDealDate
                            .Field("Explanation") = mDescription
                            ' The header fields of ProjMap take the IDs of the document's first row.
                            For i = 0 To UBound(ProjMap)
                                If ProjMap(i).P_IN_GDOCUMENT And mIDs(i) <> 0 Then
                                    If ProjMap(i).P_IS_DEBIT_CREDIT Then
                                        .Field("IDD_" & ProjMap(i).P_DEST_FIELD) = mIDs(i)
                                        .Field("IDC_" & ProjMap(i).P_DEST_FIELD) = mIDs(i)
                                    Else
                                        .Field(ProjMap(i).P_DEST_FIELD) = mIDs(i)
                                    End If
                                End If
                            Next
                            .Update()
                            If .IsValid Then
                                mDocErr = ""
                                ' A creation log entry is written only when GetAudit returns eSAFAuditAdd.
                                If mSAFConnect.GetAudit(0, "Document", mDocName, 0, LogActionEnum.eSAFAuditAdd) = LogActionEnum.eSAFAuditAdd Then
                                    mSAFConnect.WriteLog(AS_LOG_CREATE, mDocName, CInt(.Field("ID")), mDocName & " Added ID:" & CStr(.Field("ID")) & vbCrLf & "From: PDIMPORT", "", 0)
                                End If
                            Else
                                mDocErr = Convert.ToString(.Attributes(ISAFObjectAttributeEnum.AS_ATTR_ERRORSTR))
                                If mDocErr = "" Then mDocErr = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                            End If
                            .Execute("EnableLogging", Nothing, 0)
                        End With
                        If mDocErr <> "" Then mInvoice = Nothing
                    End If

                    If mInvoice Is Nothing Then
                        ' Every row of a booking order that could not be saved gets its message.
                        sRowMessage = mDocErr
                    Else
                        strFields = ""
                        strValues = ""
                        For i = 0 To UBound(ProjMap)
                            If ProjMap(i).P_IN_ROWS Then
                                If ProjMap(i).P_IS_DEBIT_CREDIT Then
                                    strFields = strFields & ", IDD_" & ProjMap(i).P_DEST_FIELD & ", IDC_" & ProjMap(i).P_DEST_FIELD
                                    strValues = strValues & ", " & If(mIDs(i) = 0, "NULL", CStr(mIDs(i))) & ", " & If(mIDs(i) = 0, "NULL", CStr(mIDs(i)))
                                Else
                                    strFields = strFields & ", " & ProjMap(i).P_DEST_FIELD
                                    strValues = strValues & ", " & If(mIDs(i) = 0, "NULL", CStr(mIDs(i)))
                                End If
                            End If
                        Next
                        strSQL = "INSERT INTO " & mDocName & "Row (Amount, ID" & mDocName & strFields & ") VALUES (" & SQLDouble(mAmount) & ", " & CStr(mInvoice.Field("ID")) & strValues & ")"
                        If mSAFConnect.ExecuteSQL(strSQL, AS_SQL_NOLOG) Then
                            sRowMessage = "OK!"
                        Else
                            sRowMessage = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                        End If
                    End If
                End If

                ' The status is padded to 40 characters, as in BDImport.
                sMessages = If(Trim(sMessages) = "", "", sMessages & vbCrLf) & UIStrings.SStr(UIStrings.safStrings.str_row) & R + 1 & " " & sRowMessage & New String(" "c, 40 - If(Len(sRowMessage) < 40, Len(sRowMessage), 39)) & " Doc no: " & mDocNo & "   Date: " & mDocDate
            End If

            If Not mCallback Is Nothing Then
                ' A False return from Notify means the user cancelled. CleanUp skips the log and
                ' dialogs, and bImported stays False, so the file is not renamed.
                If Not mCallback.Notify(124, AS_NOTIFY_UPDATE_BAR, "", Nothing) Then
                    GoTo CleanUp
                End If
            End If
        Next

        If bFirstScan Then
            sRowMessage = ""
            For Each mLog In mLogCol
                sRowMessage = sRowMessage & vbCrLf & mLog
            Next
            If sRowMessage <> "" Then
                ' The codes that could not be decoded head the log.
                sMessages = sRowMessage
                ' Only Yes starts the writing pass. Any other answer goes to NextFile, so
                ' nothing is written and the file keeps its name.
                If mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrLogQuestion) & vbCrLf & sRowMessage, SAFMsgBoxStyle.safYesNo Or SAFMsgBoxStyle.safExclamation Or SAFMsgBoxStyle.safDefaultButton2, "", "", 0) <> SAFMsgBoxResult.safYES Then
                    GoTo NextFile
                End If
            End If
            ' The second pass reads every row again from the start.
            bFirstScan = False
            GoTo FirstScan
        End If

        ' A booking order gets its AfterUpdate only when the next one starts, so the last one gets
        ' it here.
        AfterUpdate(mInvoice)

        bImported = True

NextFile:
        sErr = sMessages
        ' The description must be read before On Error Resume Next, which clears Err.
        ErrDesc = Err.Description
        On Error Resume Next
        ' The log replaces the last three characters of the path, so "K1.dbf" becomes "K1.err".
        Dim wStream As StreamWriter = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")
        wStream.WriteLine("****** Errors " & Today() & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & ErrDesc)
        wStream.Close()
        If Not mCallback Is Nothing And Not bFirstScan Then
            Call mCallback.Notify(124, AS_NOTIFY_STATUS_TEXT, " ", Nothing)
            Call mCallback.Notify(124, enuSAFNotifies.safGAUGETERMINATED, "", Nothing)

            ' The results window opens only after the writing pass.
            Dim Result As frmImpMessagesBase = New frmImpMessagesBase
            Result.Messages = sMessages
            Result.ShowDialog()
            Result.Dispose()
            Result = Nothing
        End If
        ' Clearing sErr makes the fall-through into Err_Out write and show nothing.
        sErr = ""

Err_Out:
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
        ob = Nothing
        mInvoice = Nothing
        ' mOLEConn is Nothing when its creation failed. It is tested rather than left to Resume Next,
        ' which does not cover an error raised while Err_Out is handling another one.
        If Not mOLEConn Is Nothing Then
            mOLEConn.Close()
        End If

        ' Only a completed import renames the file to .old, so a failed, declined or cancelled file
        ' can be imported again.
        If bImported Then
            Rename(FileName, FileName & ".old")
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Runs the host's AfterUpdate on a booking order that was written, and lets it go.
    ''' </summary>
    Private Sub AfterUpdate(ByRef pDoc As ISAFObject)
        Dim objParams As ISAFParams
        If Not pDoc Is Nothing Then
            If Not pDoc.EOF And Not pDoc.BOF Then
                objParams = mSAFConnect.Parent.newISAFParams
                Call set_ParamsValue(objParams, New String() {"ID", "1"}, pDoc.Field("ID"))
                pDoc.Execute("AfterUpdate", objParams, 0)
            End If
            pDoc = Nothing
        End If
    End Sub

    Private Structure ProjMapStruct
        Dim P_TABLE As String
        Dim P_SOURCE_FIELD As String
        Dim P_DEST_FIELD As String
        Dim P_IN_GDOCUMENT As Boolean
        Dim P_IS_DEBIT_CREDIT As Boolean
        Dim P_IN_ROWS As Boolean
    End Structure

End Class
