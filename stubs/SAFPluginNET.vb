' Stand-in for the host's plug-in contract Mellaria.SAF.SAFPluginNET: what a plug-in library
' offers and what each importer implements.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFPluginNET

    Public Enum SAFPluginTypeEnum
        SAFPluginExport = 2
    End Enum

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        ReadOnly Property ImportFileMask As String
        Property Properties As ISAFParams
        Property IsNETPlugin As Boolean
        Property Mode As String
        Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object
        Function ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object
        Function SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean
    End Interface

    Public Interface IPluginTypeInfoNET
        Property ClassToReplace As String
        Property ClassName As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

    Public Interface ISAFPluginNET
        Function CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.SAFEnglish) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

End Namespace
