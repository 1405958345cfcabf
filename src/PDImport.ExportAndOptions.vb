' Implements the host's import/export plugin interface with stubs: ExportData returns Nothing,
' SetOptions returns False, and IsNETPlugin and Mode are plain auto-properties with no logic of
' their own.
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class PDImport
    Implements SAFPluginNET.ISAFImportExportNET

    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Return Nothing
    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode

    ''' <summary>
    ''' Reports False without reading either argument or changing any state.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Return False
    End Function
End Class
