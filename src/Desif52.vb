Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.OleDb
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFCompNET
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

    Private Sub Class_Initialize_Renamed()

        ' The constructor creates the params object, so the Properties getter never returns
        ' Nothing before the host sets it.
        mProperties = VB6Helper.VB6Helper.CreateParams
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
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

    Private Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
    End Function

    Private Structure ProjMapStruct
        Dim P_TABLE As String
        Dim P_SOURCE_FIELD As String
        Dim P_DEST_FIELD As String
        Dim P_IN_GDOCUMENT As Boolean
        Dim P_IS_DEBIT_CREDIT As Boolean
        Dim P_IN_ROWS As Boolean
    End Structure

End Class
