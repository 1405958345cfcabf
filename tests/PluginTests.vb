Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPDImportNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

''' <summary>
''' Checks the plugin entry point the host sees. One DefaultPlugin lists the importer types with
''' their metadata. It creates an importer from a short name, and the language it is given picks the
''' file mask text. Every check goes through ISAFPluginNET only, so the class names from PluginTypes
''' are tied back to CreatePlugin by cutting off everything up to the last dot.
''' </summary>
Public Class PluginTests

    Private ReadOnly mPlugin As ISAFPluginNET = New DefaultPlugin

    <Fact>
    Public Sub PluginTypesListsTheFourImporters()
        ' ToDictionary throws on a repeated key, so a duplicate ClassName fails the test here.
        Dim types = mPlugin.PluginTypes().ToDictionary(Function(t) t.ClassName)
        ' Ordinal ordering gives a fixed key order, whatever order PluginTypes returns.
        Assert.Equal({"SAFPDImportNET.BDImport", "SAFPDImportNET.Desif52", "SAFPDImportNET.PD52Import", "SAFPDImportNET.PDImport"}, types.Keys.OrderBy(Function(k) k, StringComparer.Ordinal))
        Assert.Equal({"SDInvoice", "PDInvoice"}, types("SAFPDImportNET.PDImport").SupportedSAFTypes)
        Assert.Equal({"BDBookingO"}, types("SAFPDImportNET.Desif52").SupportedSAFTypes)
        Assert.Equal("SAF raamatupidamisorderite import (PD) (DBF, TXT, CSV)", types("SAFPDImportNET.BDImport").Description(SAFLanguageEnum.SAFEstonian))
        Assert.Equal("SAFPDImport.PD52Import", types("SAFPDImportNET.PD52Import").ClassToReplace)
        ' Each class name ends with a name that CreatePlugin accepts.
        For Each name As String In types.Keys
            ' For "SAFPDImportNET.PD52Import" the last dot is at index 14, so the substring from
            ' 15 is "PD52Import".
            Assert.NotNull(mPlugin.CreatePlugin(name.Substring(name.LastIndexOf("."c) + 1)))
        Next
    End Sub

    <Fact>
    Public Sub CreatePluginTakesTheNameInAnyCase()
        Assert.IsType(Of PDImport)(mPlugin.CreatePlugin("pdimport"))
        Assert.IsType(Of PD52Import)(mPlugin.CreatePlugin("PD52IMPORT"))
        Assert.IsType(Of BDImport)(mPlugin.CreatePlugin("BDImport"))
        Assert.IsType(Of Desif52)(mPlugin.CreatePlugin("desif52"))
        ' A name with no importer behind it gives Nothing, not an exception.
        Assert.Null(mPlugin.CreatePlugin("XMLImport"))
    End Sub

    <Theory>
    <InlineData("PDImport", "PDImport invoices file (*.txt;*.dbf;*.csv;*.accdb)|*.txt;*.dbf;*.csv;*.accdb", "PDImport arvete fail (*.txt;*.dbf;*.csv;*.accdb)|*.txt;*.dbf;*.csv;*.accdb")>
    <InlineData("PD52Import", "PDImport invoices file (*.txt)|*.txt", "PDImport arvete fail (*.txt)|*.txt")>
    <InlineData("BDImport", "PDImport file (*.dbf;*.txt;*.csv)|*.dbf;*.txt;*.csv", "PDImport fail (*.dbf;*.txt;*.csv)|*.dbf;*.txt;*.csv")>
    <InlineData("Desif52", "SAF 5.2 file (K*.dbf)|K*.dbf", "SAF 5.2 fail (K*.dbf)|K*.dbf")>
    Public Sub ImportFileMaskFollowsTheLanguage(Name As String, English As String, Estonian As String)
        Assert.Equal(Estonian, mPlugin.CreatePlugin(Name, SAFLanguageEnum.SAFEstonian).ImportFileMask)
        ' Only Estonian has its own mask text; unknown and Russian both get English.
        Assert.Equal(English, mPlugin.CreatePlugin(Name, SAFLanguageEnum.SAFUnknownLanguage).ImportFileMask)
        Assert.Equal(English, mPlugin.CreatePlugin(Name, SAFLanguageEnum.SAFRussian).ImportFileMask)
    End Sub

    <Fact>
    Public Sub PropertiesCarryNeedLicense()
        ' ParamsValue returns an Object, and the cast lets the flag combinations compare as the
        ' same enum type.
        Assert.Equal(SAFServerAttributeEnum.safLongServerRef Or SAFServerAttributeEnum.GetOtherUsers, CType(ParamsValue(mPlugin.CreatePlugin("PDImport").Properties, "NeedLicense"), SAFServerAttributeEnum))
        Assert.Equal(SAFServerAttributeEnum.saAllowNonProtectedAccess Or SAFServerAttributeEnum.saAllowProtectedAccess Or SAFServerAttributeEnum.saAllowPrinting, CType(ParamsValue(mPlugin.CreatePlugin("PD52Import").Properties, "NeedLicense"), SAFServerAttributeEnum))
        Assert.Equal(SAFServerAttributeEnum.AS_ATTR_REQUIRED Or SAFServerAttributeEnum.AS_ATTR_AUTOUPDATE Or SAFServerAttributeEnum.AS_ATTR_VISIBLE Or SAFServerAttributeEnum.AS_ATTR_DONOTADD, CType(ParamsValue(mPlugin.CreatePlugin("BDImport").Properties, "NeedLicense"), SAFServerAttributeEnum))
    End Sub
End Class
