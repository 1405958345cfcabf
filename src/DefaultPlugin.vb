' Creates this assembly's import plugins by name and describes them to the host. CreatePlugin
' first stores the caller's language in the shared gSAFLanguage, then maps the requested name to a
' new PDImport, PD52Import, BDImport or Desif52 instance. PluginTypes returns one descriptor for
' each of those four classes, giving its class name, the SAF document types it handles and a
' description in English, Estonian and Russian. The constructor loads the UI strings before any
' member can be called.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
<System.Runtime.InteropServices.ProgId("DefaultPlugin_NET.DefaultPlugin")>
Public Class DefaultPlugin
	Implements Mellaria.SAF.SAFPluginNET.ISAFPluginNET

    Private Sub Class_Initialize()

        UIStrings.LoadSAFStrings()
    End Sub

    Public Sub New()
        MyBase.New()
        ' VB.NET does not run Class_Initialize by itself, so the constructor calls it to keep the
        ' string loading that the class relies on.
        Class_Initialize()
    End Sub

    Private Function ISAFPluginNET_CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.SAFEnglish) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin

        ' An unknown language falls back to English, so gSAFLanguage always holds a concrete
        ' language once a plugin has been requested.
        If Language = SAFLanguageEnum.SAFUnknownLanguage Then
            gSAFLanguage = SAFLanguageEnum.SAFEnglish
        Else
            gSAFLanguage = Language
        End If

        Dim plugin As ISAFImportExportNET = Nothing
        ' Under Option Compare Text this Select Case ignores case, so "pdimport" also creates a
        ' PDImport. Any name not listed leaves plugin as Nothing, and the caller receives Nothing.
        Select Case Name
            Case "PDImport"
                plugin = New PDImport
            Case "PD52Import"
                plugin = New PD52Import
            Case "BDImport"
                plugin = New BDImport
            Case "Desif52"
                plugin = New Desif52
        End Select

        Return plugin
    End Function
    ''' <summary>
    ''' Each call builds a new set with four new descriptors, so a caller may change the result
    ''' without affecting later calls.
    ''' </summary>
    Private Function ISAFPluginNET_PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        Dim plugintypes As New HashSet(Of IPluginTypeInfoNET)

        Dim pluginType As IPluginTypeInfoNET = New PluginTypeInfoNET
        With pluginType
            .ClassToReplace = "SAFPDImport.PDImport"
            .ClassName = "SAFPDImportNET.PDImport"
            .PluginType = SAFPluginTypeEnum.SAFPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            ' SupportedSAFTypes holds the document type names this class handles: both invoice
            ' kinds for the two PD invoice imports, and BDBookingO for the journal import and the
            ' 5.2 decode.
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("PDInvoice")
            .Description = New Dictionary(Of SAFLanguageEnum, String)

            .Description.Add(SAFLanguageEnum.SAFEnglish, "SAF Invoice import (PD) (DBF, TXT, CSV, ACCDB)")
            .Description.Add(SAFLanguageEnum.SAFEstonian, "SAF Arvete import (PD) (DBF, TXT, CSV, ACCDB)")
            .Description.Add(SAFLanguageEnum.SAFRussian, "SAF Invoice import (PD) (DBF, TXT, CSV, ACCDB)")
        End With
        plugintypes.Add(pluginType)

        pluginType = New PluginTypeInfoNET
        With pluginType
            .ClassToReplace = "SAFPDImport.PD52Import"
            .ClassName = "SAFPDImportNET.PD52Import"
            .PluginType = SAFPluginTypeEnum.SAFPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("PDInvoice")
            .Description = New Dictionary(Of SAFLanguageEnum, String)

            .Description.Add(SAFLanguageEnum.SAFEnglish, "SAF Invoice 5.2 import (PD) (TXT)")
            .Description.Add(SAFLanguageEnum.SAFEstonian, "SAF Arvete 5.2 import (PD) (TXT)")
            .Description.Add(SAFLanguageEnum.SAFRussian, "SAF Invoice 5.2 import (PD) (TXT)")
        End With
        plugintypes.Add(pluginType)

        pluginType = New PluginTypeInfoNET
        With pluginType
            .ClassToReplace = "SAFPDImport.BDImport"
            .ClassName = "SAFPDImportNET.BDImport"
            .PluginType = SAFPluginTypeEnum.SAFPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("BDBookingO")
            .Description = New Dictionary(Of SAFLanguageEnum, String)

            .Description.Add(SAFLanguageEnum.SAFEnglish, "SAF journal-book import (PD) (DBF, TXT, CSV)")
            .Description.Add(SAFLanguageEnum.SAFEstonian, "SAF raamatupidamisorderite import (PD) (DBF, TXT, CSV)")
            .Description.Add(SAFLanguageEnum.SAFRussian, "SAF journal-book import (PD) (DBF, TXT, CSV)")
        End With
        plugintypes.Add(pluginType)

        ' Unlike the other three descriptors, this one sets no ClassToReplace.
        pluginType = New PluginTypeInfoNET
        With pluginType
            .ClassName = "SAFPDImportNET.Desif52"
            .PluginType = SAFPluginTypeEnum.SAFPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("BDBookingO")
            .Description = New Dictionary(Of SAFLanguageEnum, String)

            ' Each description table has one entry for every language, and the Russian text
            ' repeats the English one.
            .Description.Add(SAFLanguageEnum.SAFEnglish, "SAF 5.2 decode (K*.dbf)")
            .Description.Add(SAFLanguageEnum.SAFEstonian, "SAF 5.2 desifreering (K*.dbf)")
            .Description.Add(SAFLanguageEnum.SAFRussian, "SAF 5.2 decode (K*.dbf)")
        End With
        plugintypes.Add(pluginType)

        Return plugintypes
    End Function

End Class
