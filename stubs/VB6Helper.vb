' Stand-in for the host's helper libraries Mellaria.SAF.VB6Helper and
' Mellaria.SAF.SAFServer.SAFServerFunctions.VB6Helper: a new parameter set, and the language
' constants that the register log passes to Translate.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.VB6Helper
    Public Module VB6Helper
        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function
    End Module
End Namespace

Namespace Mellaria.SAF.SAFServer.SAFServerFunctions.VB6Helper
    Public Module VB6
        Public Const Lang_SRB_Cyrillic As SAFLanguageEnum = SAFLanguageEnum.safDefault
        Public Const CurrentLanguage As SAFLanguageEnum = SAFLanguageEnum.safLanguageUser
    End Module
End Namespace
