Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class PDImport
    Inherits SAFPluginNET.ISAFImportExportNET

    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Dim result As Object = Nothing

        Return result
    End Function

    ''' <summary>
    ''' Auto-implemented property; it stays False until a caller assigns it.
    ''' </summary>
    Public Property IsNETPlugin As Boolean

    ''' <summary>
    ''' Auto-implemented property; it stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property Mode As String

    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean
        Dim result As Boolean

        Return result
    End Function
End Class
