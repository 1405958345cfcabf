' Imports invoice rows from a text or CSV file, a Visual FoxPro table or an Access table into SAF
' documents, and is called through the ISAFImportExportNET interface. The second character of the
' file name chooses whether SDInvoice or PDInvoice documents are created. Each row passes twice
' through CheckRowData and SaveRecord. These take no arguments and share state with this method
' through class fields: the current row, the column sets, bFirstScan, mLogCol and the open invoice
' and booking. After the second pass, the invoice and booking still held are linked, finalized or
' deleted. Messages go to a .err file and a dialog, and a completed import renames the source to
' .old. Option Compare Text makes every string comparison here case-insensitive, so ".CSV" matches
' ".csv".
Option Compare Text
Imports Microsoft.VisualBasic.ControlChars
Imports System.Windows.Forms
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFCompNET
Imports System.IO
Imports System.Data.OleDb
Imports System.Text
Partial Public Class PDImport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' No return value is ever assigned, so the caller gets Nothing. The outcome shows only in the
    ''' .err file, the dialogs and the renaming of the source file.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim sFileText, sErr, sRowMessage, sMessages, sErrDescription, sFolder, sFileName, sField As String
        Dim FileRows(), Fields() As String
        Dim i, j, iBDBookingO As Integer
        Dim bImported As Boolean
        Dim oFrmBase As frmImpMessagesBase
        Dim oParams As ISAFParams
        Dim strWriter As StreamWriter
        Dim strReader As StreamReader
        sErr = ""
        sMessages = ""
        ' Starts with an empty array, so UBound is -1 until a text file is split into it.
        ReDim FileRows(-1)
        ' Any runtime error jumps to ExitPoint, which logs whatever sErr holds at that
        ' moment. sErr is therefore set ahead of each stage so the log names the stage that
        ' failed.
        On Error GoTo ExitPoint

        ' Stored in the class field first, because every later option lookup and document call
        ' goes through the field.
        mSAFConnect = SAFConnect
        ' The instance may import several files: only a .dbf or .accdb file reads through ADO.
        mUseADO = False : bUseAccDB = False

        ' Leaves at once: no log, no cleanup and no rename.
        If mSAFConnect Is Nothing Then
            Exit Function
        End If

        Dim rsUnit As ISAFObject
        ' The unit is searched in order: by SAFINDEX 'SAFTk', then Code 'tk', then Code '-'. The
        ' first lookup that finds a record wins.
        rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where SAFINDEX='SAFTk'", "", "", "", SAFRecordSetType.SAFUpdatableRecordset)
        If rsUnit.EOF Then
            rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='tk'", "", "", "", SAFRecordSetType.SAFUpdatableRecordset)
        End If
        If rsUnit.EOF Then
            rsUnit = mSAFConnect.Parent.InitObject("Select ID from GRUnit where Code='-'", "", "", "", SAFRecordSetType.SAFUpdatableRecordset)
        End If
        If rsUnit.EOF Then
            ' sErr is still empty here, so ExitPoint writes no .err file, and the source is not
            ' renamed because bImported stays False.
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrUnit), SAFMsgBoxStyle.safExclamation, "", "", 0)
            GoTo ExitPoint
        End If
        mDefaultIDGRUnit = CInt(rsUnit.Field("ID"))
        rsUnit = Nothing

        mSAFServer = mSAFConnect.Parent

        ' Set before the extension branch. Because of this, an unreadable file, a header-only text
        ' file, an empty table and an unsupported extension are all logged with the open-file
        ' message.
        sErr = UIStrings.SStr(UIStrings.safStrings.str_ErrOpenFile)

        If Right(FileName, 4) = ".txt" OrElse Right(FileName, 4) = ".csv" Then
            ' .txt või .csv faili algne kood
            strReader = New StreamReader(FileName, System.Text.Encoding.Default, True)
            sFileText = strReader.ReadToEnd()
            strReader.Close()
            ' Row 0 is the header. A trailing line break leaves an empty last element, which still
            ' reaches the row loop as a row.
            FileRows = Split(sFileText, vbCrLf)


            ' i is the index of the last data row. For example, a header plus three rows with no
            ' final line break gives 3.
            i = UBound(FileRows)
            ' A bare file name with no backslash makes Left get a negative length and raise an
            ' error. That error ends in ExitPoint with the open-file message.
            sFolder = Left(FileName, InStrRev(FileName, "\") - 1)
            sFileName = Right(FileName, Len(FileName) - Len(sFolder) - 1)
            ' Only a header line, or a single line, counts as nothing to import.
            If i = 0 Then GoTo ExitPoint

        ElseIf Right(FileName, 4) = ".dbf" Then
            mUseADO = True
            mOLEConn = New OleDb.OleDbConnection
            sFolder = Left(FileName, InStrRev(FileName, "\") - 1)
            sFileName = Right(FileName, Len(FileName) - Len(sFolder) - 1)
            If Right(sFileName, 4) = ".dbf" Then sFileName = Left(sFileName, Len(sFileName) - 4)
            ' The Visual FoxPro provider takes the folder as its data source, and each .dbf file
            ' in it is a table. The query therefore names the table by the file name without its
            ' extension.
            mOLEConn.ConnectionString = "Provider=VFPOLEDB.1;Data Source=" & sFolder
            ' Opened explicitly, and left open until ExitCleanUp closes it.
            mOLEConn.Open()
            mOLECommand = New OleDb.OleDbCommand("select * from " & sFileName, mOLEConn)
            mOleDataAdapter = New OleDb.OleDbDataAdapter(mOLECommand)
            'create new datatable(This will be where the data is populated)
            DT = New DataTable
            'Populate DataTable using fill method of dataadapter
            mOleDataAdapter.Fill(DT)
            If DT Is Nothing Then GoTo ExitPoint
            ' An empty table ends in ExitPoint with the open-file message.
            If DT.Rows.Count = 0 Then GoTo ExitPoint
            ' In the ADO branches, i is the row count. It feeds the gauge only, because the row
            ' loop uses DT.Rows directly.
            i = DT.Rows.Count


        ElseIf Right(FileName, 6) = ".accdb" Then
            mUseADO = True
            bUseAccDB = True
            mOLEConn = New OleDb.OleDbConnection
            sFolder = Left(FileName, InStrRev(FileName, "\") - 1)
            sFileName = Right(FileName, Len(FileName) - Len(sFolder) - 1)
            If Right(sFileName, 6) = ".accdb" Then sFileName = Left(sFileName, Len(sFileName) - 6)
            ' The Access provider takes the full file path. The table is always Eksport, and the
            ' stripped sFileName is used only to find the import type.
            mOLEConn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FileName
            mOLECommand = New OleDb.OleDbCommand("select * from Eksport", mOLEConn)
            mOleDataAdapter = New OleDb.OleDbDataAdapter(mOLECommand)
            'create new datatable(This will be where the data is populated)
            DT = New DataTable
            'Populate DataTable using fill method of dataadapter
            mOleDataAdapter.Fill(DT)
            If DT Is Nothing Then GoTo ExitPoint
            If DT.Rows.Count = 0 Then GoTo ExitPoint
            i = DT.Rows.Count

        Else
            GoTo ExitPoint
        End If

        ' For example, "aM0105.csv" gives "M". Under Option Compare Text, "m" matches as well.
        mImportType = Mid(sFileName, 2, 1)
        If mImportType = "M" Then
            mDocName = "SDInvoice" 'Sisendi tüüp M
            bJae = False
        ElseIf mImportType = "O" Or mImportType = "J" Then
            mDocName = "PDInvoice" 'Sisendi tüüp O või J
            bJae = True
        Else
            sErr = UIStrings.SStr(UIStrings.safStrings.str_ErrInvalidType)
            GoTo ExitPoint
        End If

        ' Impordi parameetrid
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocSeries", 0, False)
        If mDocName = "SDInvoice" Then
            bCreateBDBookingO = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Import", "SDInvoice.CreateBDBookingO", False, False)
            If bCreateBDBookingO = True Then
                ' True only when the stored option text equals "FromSourceDoc". Any other text, or
                ' the empty default, gives False.
                bFromSourceDoc = CBool(Convert.ToString(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Import", "SDInvoice.BDBookingO.SourceDocNo", "", False)) = "FromSourceDoc")
                bReCreateBDBookingO = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Import", "SDInvoice.ReCreateBDBookingO", False, False)
            End If
        End If
        ' When a type or series is missing, the Else block is skipped. Control falls through to
        ' ExitPoint, which logs and shows the translated message, and the file keeps its name.
        If mDocTypeID = 0 Then
            sErr = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault)
        ElseIf mDocSeriesID = 0 Then
            sErr = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault)
        Else
            If Not mCallback Is Nothing Then
                ' The maximum allows for two passes of i increments each, plus two more. For
                ' example, 10 rows gives 22, and the next line uses one of them.
                mCallback.Notify(124, enuSAFNotifies.safGAUGESETMAXVALUE, "", i * 2 + 2)
                mCallback.Notify(124, enuSAFNotifies.safGAUGEINCREMENTVALUE, "", Nothing)
            End If

            ' From here on, any runtime error is logged under the data-error message.
            sErr = UIStrings.SStr(UIStrings.safStrings.str_ErrDataError)
            ' Marks the checking pass. Per-row messages are collected only once this is False.
            bFirstScan = True

            'First scan
            mLogCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If mUseADO = True Then
                With DT
                    UCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    RCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For j = 0 To .Columns.Count - 1
                        sField = .Columns(j).ColumnName
                        ' H_ columns are renamed to U_, and L_ columns to I_. For example,
                        ' "H_Kood" becomes "U_Kood" and goes into UCol, and the next If also puts
                        ' it into RCol. A column already named "U_Kood" goes only into RCol.
                        If Left(sField, 2) = "H_" Or Left(sField, 2) = "L_" Then
                            If Left(sField, 2) = "H_" Then
                                sField = "U_" & Right(sField, Len(sField) - 2)
                            Else
                                sField = "I_" & Right(sField, Len(sField) - 2)
                            End If
                            UCol.Add(sField)
                        End If
                        If Left(sField, 2) = "U_" Or Left(sField, 2) = "I_" Then
                            RCol.Add(sField)
                        End If
                        ' Add from BDBookingO
                        If bCreateBDBookingO = True Then
                            ' The original column name is matched case-insensitively. Each of the
                            ' seven named cases falls through to the counter, and any other name
                            ' skips it.
                            Select Case .Columns(j).ColumnName
                                Case "RealKonto"
                                Case "RealKoht"
                                Case "ReatKonto"
                                Case "ReatKoht"
                                Case "ArtKonto"
                                Case "ArtKoht"
                                Case "Vksumma"
                                Case Else
                                    Continue For
                            End Select
                            iBDBookingO = iBDBookingO + 1
                        End If
                        ' Add from BDBookingO END
                    Next

                    ' Add from BDBookingO
                    If iBDBookingO = 7 Then
                        ' Reached only when the count is exactly seven. The booking then needs its
                        ' own document type and series options, and a missing one stops the import
                        ' through ExitPoint with a translated message.
                        mBDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "BDBookingO", "GRDocType", 0, False)
                        mBDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "BDBookingO", "GRDocSeries", 0, False)
                        If mBDocTypeID = 0 Then
                            sErr = mSAFConnect.Parent.Translate("BDBookingO", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault)
                            GoTo ExitPoint
                        End If
                        If mBDocSeriesID = 0 Then
                            sErr = mSAFConnect.Parent.Translate("BDBookingO", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault)
                            GoTo ExitPoint
                        End If
                    Else
                        ' Turns booking creation off for this import, even if the user option
                        ' asked for it.
                        bCreateBDBookingO = False
                    End If
                    ' Add from BDBookingO END


                    Do
                        For j = 0 To .Rows.Count - 1
                            ' Set before each call, because CheckRowData and SaveRecord take no
                            ' arguments.
                            mCurrentRow = .Rows(j)
                            sRowMessage = CheckRowData()
                            ' A row marked "IncorrectInvoice" is skipped silently: it is not saved
                            ' and gets no message, but it still advances the gauge.
                            If sRowMessage = "IncorrectInvoice" Then
                            Else
                                If sRowMessage = "" Then
                                    ' SaveRecord runs only when the check returned no message. Its
                                    ' own result then becomes the row message.
                                    sRowMessage = SaveRecord()
                                    If sRowMessage = "Canceled" Then
                                        sMessages = sMessages & vbCrLf & UIStrings.SStr(UIStrings.safStrings.str_Canceled)
                                        GoTo ExError
                                    End If
                                End If
                                If bFirstScan = False Then
                                    ' Pads the message to 40 characters before the document number
                                    ' and date. For example, "OK" gets 38 spaces. A message of 40
                                    ' characters or more gets just one space.
                                    sMessages = If(Trim(sMessages) = "", "", sMessages & vbCrLf) & sRowMessage & New String(Chr(32), 40 - If(Len(sRowMessage) < 40, Len(sRowMessage), 39)) & " Doc no: " & mDocNo & "   Date: " & mDocDate
                                End If
                            End If
                            If Not mCallback Is Nothing Then
                                ' A False result means the user cancelled at the gauge. The jump
                                ' skips all logging, and bImported stays False, so the file is not
                                ' renamed.
                                If mCallback.Notify(124, enuSAFNotifies.safGAUGEINCREMENTVALUE, "", Nothing) = False Then
                                    GoTo ExitCleanUp
                                End If
                            End If
                        Next

                        mStr = ""
                        If bFirstScan = True Then
                            For Each mLog In mLogCol
                                ' Keeps entries that start with the add-error or missing-error
                                ' text. It also keeps entries whose start matches the
                                ' field-missing text minus its last three characters, so anything
                                ' after that prefix may differ.
                                If Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_ErrAdd))) = UIStrings.SStr(UIStrings.safStrings.str_ErrAdd) _
                                Or Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_ErrMissing))) = UIStrings.SStr(UIStrings.safStrings.str_ErrMissing) _
                                Or Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_FieldMissing)) - 3) = Left(UIStrings.SStr(UIStrings.safStrings.str_FieldMissing), Len(UIStrings.SStr(UIStrings.safStrings.str_FieldMissing)) - 3) Then
                                    mStr = mStr & vbCrLf & mLog
                                End If
                            Next mLog
                            If mStr <> "" Then
                                sMessages = mStr & vbCrLf & sMessages
                                ' Default button 2 means No. That choice goes to ExError without a
                                ' second pass.
                                If mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrLogQuestion) & vbCrLf & mStr, SAFMsgBoxStyle.safYesNo Or SAFMsgBoxStyle.safExclamation Or SAFMsgBoxStyle.safDefaultButton2, "", "", 0) = SAFMsgBoxResult.safYES Then
                                    bFirstScan = False
                                    ' Runs every row again with bFirstScan False, so messages are
                                    ' now collected.
                                    Continue Do
                                Else
                                    GoTo ExError
                                End If
                            Else
                                ' With no blocking entries, the loop repeats without asking, so a
                                ' second pass always follows a clean first pass.
                                bFirstScan = False
                            End If
                        Else
                            ' The second pass is finished. This is the only way out of the loop
                            ' besides the GoTo jumps.
                            Exit Do
                        End If
                    Loop
                End With
                If bFirstScan = False Then
                    ' Add from BDBookingO
                    If mInvoice IsNot Nothing And mBDBookingO IsNot Nothing Then
                        If mBDBookingO.EOF = False And mBDBookingO.BOF = False And mInvoice.EOF = False And mInvoice.BOF = False Then
                            ' The filter "1=0" opens an empty updatable recordset that serves only
                            ' to add one link row.
                            mGDocRel = mSAFServer.InitObject("GDocRel", "", "1=0", "", SAFRecordSetType.SAFUpdatableRecordset)
                            With mGDocRel
                                .AddNew()
                                .Field("PrevDocName") = "SDInvoice"
                                .Field("NextDocName") = "BDBookingO"
                                ' Links the invoice and booking that are still held in the class
                                ' fields after the last row.
                                .Field("IDPrevDoc") = mInvoice.Field("ID")
                                .Field("IDNextDoc") = mBDBookingO.Field("ID")
                                .Update()
                            End With
                            mGDocRel = Nothing
                        End If
                    End If
                    ' Add from BDBookingO END

                    ' Add from BDBookingO
                    If Not mInvoice Is Nothing Then
                        If mInvoice.EOF = False And mInvoice.BOF = False Then
                            ' bErrorOccured is set outside this method. When it is set, the held
                            ' invoice and booking are deleted instead of being finalized, and the
                            ' flag is reset.
                            If bErrorOccured = False Then
                                oParams = mSAFConnect.Parent.newISAFParams
                                ParamsValue(oParams, New String() {"ID", "1"}) = mInvoice.Field("ID")
                                mInvoice.Execute("AfterUpdate", oParams, 0)
                                oParams = Nothing
                                mInvoice = Nothing
                            Else
                                bErrorOccured = False
                                mInvoice.Delete()
                                If Not mBDBookingO Is Nothing Then
                                    ' A failed booking delete is ignored, and the normal handler
                                    ' is restored right after.
                                    On Error Resume Next
                                    mBDBookingO.Delete()
                                    On Error GoTo ExitPoint
                                End If
                                oParams = Nothing
                                mInvoice = Nothing
                                mBDBookingO = Nothing
                            End If
                        End If
                    End If
                    ' Add from BDBookingO END

                    ' Add from BDBookingO
                    If Not mBDBookingO Is Nothing Then
                        ' The booking is finalized after the invoice, and only if it was not
                        ' deleted above.
                        If mBDBookingO.EOF = False And mBDBookingO.BOF = False Then
                            oParams = mSAFConnect.Parent.newISAFParams
                            ParamsValue(oParams, New String() {"ID", "1"}) = mBDBookingO.Field("ID")
                            mBDBookingO.Execute("AfterUpdate", oParams, 0)
                            oParams = Nothing
                            mBDBookingO = Nothing
                        End If
                    End If
                    ' Add from BDBookingO END
                End If
            Else

                ' The header line is split on semicolons after trimming.
                Fields = Split(Trim(FileRows(0)), ";")
                ' Maps each header name, after H_ and L_ renaming, to its column index, ignoring
                ' case. A repeated name makes Add raise an error, which ends in ExitPoint with the
                ' data-error message.
                mFields = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

                '!! HashSet üle viimine teeb stringi tähtede mõõtu ebaoluliseks
                UCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                RCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For j = 0 To UBound(Fields)
                    sField = Fields(j)
                    ' Unlike the ADO branch, a renamed H_ or L_ field goes only into UCol, because
                    ' the RCol test is an ElseIf here.
                    If Left(sField, 2) = "H_" Or Left(sField, 2) = "L_" Then
                        If Left(sField, 2) = "H_" Then
                            sField = "U_" & Right(sField, Len(sField) - 2)
                        Else
                            sField = "I_" & Right(sField, Len(sField) - 2)
                        End If
                        UCol.Add(sField)
                    ElseIf Left(sField, 2) = "U_" Or Left(sField, 2) = "I_" Then
                        RCol.Add(sField)
                    End If
                    mFields.Add(sField, j) ' mustaks laadida kõik terminid sest UCol ja RCol kõik väljad ei sisalda

                    ' Add from BDBookingO
                    If bCreateBDBookingO = True Then
                        ' The renamed name is tested. None of the seven names starts with H_ or
                        ' L_, so renaming never changes the match.
                        Select Case sField
                            Case "RealKonto"
                            Case "RealKoht"
                            Case "ReatKonto"
                            Case "ReatKoht"
                            Case "ArtKonto"
                            Case "ArtKoht"
                            Case "Vksumma"
                            Case Else
                                Continue For
                        End Select
                        iBDBookingO = iBDBookingO + 1
                    End If
                    ' Add from BDBookingO END
                Next j

                ' Add from BDBookingO
                If iBDBookingO = 7 Then
                    ' The same rule as for ADO: all seven booking columns require the booking
                    ' document type and series, or the import stops.
                    mBDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "BDBookingO", "GRDocType", 0, False)
                    mBDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "BDBookingO", "GRDocSeries", 0, False)
                    If mBDocTypeID = 0 Then
                        sErr = mSAFConnect.Parent.Translate("BDBookingO", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault)
                        GoTo ExitPoint
                    End If
                    If mBDocSeriesID = 0 Then
                        sErr = mSAFConnect.Parent.Translate("BDBookingO", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.safLanguageUser, SAFLanguageEnum.safLanguageDefault)
                        GoTo ExitPoint
                    End If
                Else
                    bCreateBDBookingO = False
                End If
                ' Add from BDBookingO END


                Do
                    ' Starts at 1 to skip the header row in FileRows(0).
                    For j = 1 To i
                        ' Placed in the shared field before each call, for the same reason as
                        ' mCurrentRow.
                        mFileRow = Trim(FileRows(j))
                        sRowMessage = CheckRowData()
                        If sRowMessage = "IncorrectInvoice" Then
                        Else
                            If sRowMessage = "" Then
                                sRowMessage = SaveRecord()
                                If sRowMessage = "Canceled" Then
                                    sMessages = sMessages & vbCrLf & UIStrings.SStr(UIStrings.safStrings.str_Canceled)
                                    GoTo ExError
                                End If
                            End If
                            If bFirstScan = False Then
                                ' j + 1 is the 1-based line number in the file. For example, the
                                ' first data row, j = 1, is reported as row 2.
                                sMessages = If(Trim(sMessages) = "", "", sMessages & vbCrLf) & UIStrings.SStr(UIStrings.safStrings.str_row) & CStr(j + 1) & " " & sRowMessage & New String(Chr(32), 40 - If(Len(sRowMessage) < 40, Len(sRowMessage), 39)) & " Doc no: " & mDocNo & "   Date: " & mDocDate
                            End If
                        End If
                        If Not mCallback Is Nothing Then
                            If mCallback.Notify(124, enuSAFNotifies.safGAUGEINCREMENTVALUE, "", Nothing) = False Then
                                GoTo ExitCleanUp
                            End If
                        End If
                    Next j
                    ' The same filter and prompt as in the ADO branch, deciding between a second
                    ' pass and ExError.
                    mStr = ""
                    If bFirstScan = True Then
                        For Each mLog In mLogCol
                            If Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_ErrAdd))) = UIStrings.SStr(UIStrings.safStrings.str_ErrAdd) _
                            Or Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_ErrMissing))) = UIStrings.SStr(UIStrings.safStrings.str_ErrMissing) _
                            Or Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_FieldMissing)) - 3) = Left(UIStrings.SStr(UIStrings.safStrings.str_FieldMissing), Len(UIStrings.SStr(UIStrings.safStrings.str_FieldMissing)) - 3) Then
                                mStr = mStr & vbCrLf & mLog
                            End If
                        Next mLog
                        If mStr <> "" Then
                            sMessages = mStr & vbCrLf & sMessages
                            If mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrLogQuestion) & vbCrLf & mStr, SAFMsgBoxStyle.safYesNo Or SAFMsgBoxStyle.safExclamation Or SAFMsgBoxStyle.safDefaultButton2, "", "", 0) = SAFMsgBoxResult.safYES Then
                                bFirstScan = False
                                Continue Do
                            Else
                                GoTo ExError
                            End If
                        Else
                            bFirstScan = False
                        End If
                    Else
                        Exit Do
                    End If
                Loop


                If bFirstScan = False Then
                    ' Add from BDBookingO
                    If j >= i And mInvoice IsNot Nothing And mBDBookingO IsNot Nothing Then
                        If mBDBookingO.EOF = False And mBDBookingO.BOF = False And mInvoice.EOF = False And mInvoice.BOF = False Then
                            mGDocRel = mSAFServer.InitObject("GDocRel", "", "1=0", "", SAFRecordSetType.SAFUpdatableRecordset)
                            With mGDocRel
                                .AddNew()
                                .Field("PrevDocName") = "SDInvoice"
                                .Field("NextDocName") = "BDBookingO"
                                .Field("IDPrevDoc") = mInvoice.Field("ID")
                                .Field("IDNextDoc") = mBDBookingO.Field("ID")
                                .Update()
                            End With
                            mGDocRel = Nothing
                        End If
                    End If
                    ' Add from BDBookingO END

                    If j >= i And Not mInvoice Is Nothing Then
                        If mInvoice.EOF = False And mInvoice.BOF = False Then
                            If bErrorOccured = False Then
                                oParams = mSAFConnect.Parent.newISAFParams
                                ParamsValue(oParams, New String() {"ID", "1"}) = mInvoice.Field("ID")
                                mInvoice.Execute("AfterUpdate", oParams, 0)

                                oParams = Nothing
                                mInvoice = Nothing

                            Else
                                bErrorOccured = False
                                mInvoice.Delete()
                                If Not mBDBookingO Is Nothing Then
                                    On Error Resume Next
                                    mBDBookingO.Delete()
                                    On Error GoTo ExitPoint
                                End If
                                oParams = Nothing
                                mInvoice = Nothing
                                mBDBookingO = Nothing
                            End If
                        End If
                    End If

                    ' Add from BDBookingO
                    If j >= i And Not mBDBookingO Is Nothing Then
                        If mBDBookingO.EOF = False And mBDBookingO.BOF = False Then
                            oParams = mSAFConnect.Parent.newISAFParams
                            ParamsValue(oParams, New String() {"ID", "1"}) = mBDBookingO.Field("ID")
                            mBDBookingO.Execute("AfterUpdate", oParams, 0)
                            oParams = Nothing
                            mBDBookingO = Nothing
                        End If
                    End If
                    ' Add from BDBookingO END

                End If

            End If
            ' Set only when both passes completed. It allows the rename to .old in ExitCleanUp.
            ' Jumps to ExError from a cancel or a No answer leave it False.
            bImported = True
ExError:

            ' Entries starting with the added text are gathered from mLogCol and placed ahead of
            ' the row messages.
            mStr = ""
            For Each mLog In mLogCol
                If Left(mLog, Len(UIStrings.SStr(UIStrings.safStrings.str_Added))) = UIStrings.SStr(UIStrings.safStrings.str_Added) Then
                    mStr = mStr & vbCrLf & mLog
                End If
            Next mLog
            If mStr <> "" Then
                ' Drops the line break that the first appended entry brought with it.
                If Left(mStr, 2) = vbCrLf Then
                    mStr = Mid(mStr, 3)
                End If
                sMessages = mStr & vbCrLf & sMessages
            End If


            ' The messages are copied to sErr. sErrDescription holds any pending runtime error
            ' text, which is empty after a normal finish.
            sErr = sMessages
            sErrDescription = Err.Description

            ' From here on, failures in writing the log or showing the dialog are ignored.
            On Error Resume Next

            ' Only a notice is shown. No .err file is written.
            If Trim(sMessages) = "" Then

                If Not mCallback Is Nothing Then
                    mCallback.Notify(124, enuSAFNotifies.safGAUGEADDMESSAGE, " ", Nothing)
                    mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ErrNoCorrectRows), SAFMsgBoxStyle.safOKOnly, "", "", 0) 'Ühtegi korrektset rida ei leitud!
                End If

            Else
                ' Replaces the extension with "err" and keeps the dot. For example,
                ' "C:\in\aM01.accdb" loses "accdb" and becomes "C:\in\aM01.err", and "aM01.csv"
                ' loses "csv" and becomes "aM01.err".
                If bUseAccDB = True Then
                    strWriter = New StreamWriter(Left(FileName, Len(FileName) - 5) & "err")
                Else
                    strWriter = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")
                End If
                ' Creating the StreamWriter with a path overwrites any earlier .err file, so only
                ' the latest run is kept.
                strWriter.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & sErrDescription)
                strWriter.Close()

                ' The message dialog appears only after a second pass. When the user declined, the
                ' messages exist only in the .err file.
                If Not mCallback Is Nothing And bFirstScan = False Then

                    mCallback.Notify(124, enuSAFNotifies.safGAUGEADDMESSAGE, " ", Nothing)
                    mCallback.Notify(124, enuSAFNotifies.safGAUGETERMINATED, "", Nothing)

                    oFrmBase = New frmImpMessagesBase
                    oFrmBase.Messages = sMessages
                    oFrmBase.ShowDialog()
                    oFrmBase.Dispose()
                    oFrmBase = Nothing
                End If
            End If
            ' Cleared so that ExitPoint, which comes next, does not write the log a second time.
            sErr = ""
        End If
ExitPoint:
        ' Read before switching to Resume Next, so the log carries the description of the error
        ' that jumped here. It is empty when ExitPoint is reached by GoTo or by falling through.
        sErrDescription = Err.Description
        On Error Resume Next
        ' Runs for errors raised, stage messages set in sErr, and missing document type or series
        ' options.
        If sErr <> "" Then
            If bUseAccDB = True Then
                strWriter = New StreamWriter(Left(FileName, Len(FileName) - 5) & "err")
            Else
                strWriter = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err")
            End If
            strWriter.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & sErr & vbCrLf & sErrDescription)
            strWriter.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.safGAUGEADDMESSAGE, " ", Nothing)
                mCallback.MsgBox(124, sErr & vbCrLf & sErrDescription, SAFMsgBoxStyle.safExclamation, "", "", 0)
            End If
        End If

ExitCleanUp:
        On Error Resume Next
        oParams = Nothing
        ' The .dbf connection is still open here. For the other paths this only tidies up.
        If Not mOLEConn Is Nothing Then mOLEConn.Close()
        mOLEConn = Nothing
        ' Renames "x.csv" to "x.csv.old", but only after a completed import. If the move fails,
        ' for example because the .old file already exists, the error is swallowed and then
        ' cleared.
        If Right(FileName, 4) <> ".old" And bImported = True Then File.Move(FileName, FileName & ".old")
        Err.Clear()
    End Function

End Class
