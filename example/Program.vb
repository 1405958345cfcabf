' The start: a short console host that does the host program's part and no more. It opens the
' stand-in database, loads the plug-in, creates the importer named on the command line and has it
' import a file, answering the importer's questions on the console.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPDImportNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFServer
Imports Mellaria.SAF.SAFTypeLibNET

Public Module Program

    Public Const Usage As String = "Usage: Example.exe DATABASE IMPORTER FILE [English|Estonian|Russian]"

    ''' <summary>
    ''' Returns the process exit code: 2 when fewer than three arguments are given, 1 when the
    ''' importer name is not recognised, and 0 after the import. Exceptions are not caught here.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        Dim language As SAFLanguageEnum = SAFLanguageEnum.SAFEnglish
        ' Enum.Parse ignores case, so "russian" is looked up as "SAFrussian". A name that matches
        ' no member throws, and Main ends with an exception instead of an exit code.
        If args.Length > 3 Then language = CType([Enum].Parse(GetType(SAFLanguageEnum), "SAF" & args(3), True), SAFLanguageEnum)

        ' Using disposes the server on both the early Return 1 and the normal end.
        Using server As New SQLiteServer(args(0))
            Dim plugin As ISAFPluginNET = New DefaultPlugin
            For Each pluginType As IPluginTypeInfoNET In plugin.PluginTypes()
                Console.WriteLine(pluginType.ClassName & " (" & String.Join(", ", pluginType.SupportedSAFTypes) & "): " & pluginType.Description(language))
            Next

            Dim importer As ISAFImportExportNET = plugin.CreatePlugin(args(1), language)
            If importer Is Nothing Then
                Console.Error.WriteLine("No importer " & args(1))
                Return 1
            End If
            ' The callback must be set before ImportData so the importer's questions and progress
            ' reach the console.
            importer.Callback = New ConsoleCallback
            Console.WriteLine(importer.ImportFileMask)
            ' The Windows host hands the file over with backslashes.
            importer.ImportData(New SQLiteConnect(server, 1), IO.Path.GetFullPath(args(2)).Replace("/"c, "\"c))
        End Using
        Return 0
    End Function

End Module

''' <summary>Prints what the importer tells the user and reads the answers from standard input.</summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    ''' <summary>
    ''' Gauge state is kept between Notify calls and restarts when a new maximum arrives.
    ''' </summary>
    Private mMax, mValue As Integer

    Public Function MsgBox(Owner As Integer, Prompt As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Console.WriteLine(Prompt)
        ' A prompt without the Yes/No bit is only shown and answered OK without reading input.
        If (Style And SAFMsgBoxStyle.safYesNo) = 0 Then Return SAFMsgBoxResult.safOK
        Console.Write(If((Style And SAFMsgBoxStyle.safDefaultButton2) <> 0, "Yes/No [No]: ", "Yes/No [Yes]: "))
        Dim answer As String = Console.ReadLine()
        ' An empty answer takes the default button. With safDefaultButton2 in Style, pressing
        ' Enter gives safNo.
        If String.IsNullOrWhiteSpace(answer) Then Return If((Style And SAFMsgBoxStyle.safDefaultButton2) <> 0, SAFMsgBoxResult.safNo, SAFMsgBoxResult.safYES)
        ' Any answer starting with y, such as "Y" or "yes", counts as Yes. Everything else,
        ' including "ok", counts as No.
        Return If(answer.Trim().StartsWith("y", StringComparison.OrdinalIgnoreCase), SAFMsgBoxResult.safYES, SAFMsgBoxResult.safNo)
    End Function

    Public Function Notify(Owner As Integer, Notification As enuSAFNotifies, Text As String, Value As Object) As Boolean Implements ISAFCallback.Notify
        Select Case Notification
            Case enuSAFNotifies.safGAUGESETMAXVALUE
                mMax = CInt(Value)
                mValue = 0
            Case enuSAFNotifies.safGAUGEINCREMENTVALUE
                mValue += 1
                Console.WriteLine("Progress " & mValue & "/" & mMax)
            Case enuSAFNotifies.safGAUGEADDMESSAGE
                If Not String.IsNullOrWhiteSpace(Text) Then Console.WriteLine(Text)
            Case enuSAFNotifies.safGAUGETERMINATED
                Console.WriteLine("Done")
        End Select
        ' True is returned for every notification, including ones this Select ignores.
        Return True
    End Function

    ''' <summary>Prints the parameters and reads the Action: its number, its text, empty for the default, or "cancel".</summary>
    Public Function InputBox(Owner As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean Implements ISAFCallback.InputBox
        Console.WriteLine(Title)
        For Each name As String In Params.Names
            ' Array values are choice lists. They are printed below as numbered choices instead.
            If TypeOf Params(name) Is Object() Then Continue For
            Console.WriteLine("  " & name & ": " & Convert.ToString(Params(name)))
        Next
        ' Params must hold an Object array under "Action", or this conversion throws.
        Dim choices As Object() = CType(Params("Action"), Object())
        For i As Integer = 0 To choices.Length - 1
            Console.WriteLine("  " & (i + 1) & ". " & Convert.ToString(choices(i)))
        Next
        Console.Write("Action [" & Convert.ToString(Params("Action", "DefaultValue")) & "]: ")
        ' ReadLine gives Nothing at end of input. That becomes "", which selects the default.
        Dim answer As String = If(Console.ReadLine(), "").Trim()
        If answer.Equals("cancel", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim number As Integer
        If answer = "" Then
            Params("Action") = Params("Action", "DefaultValue")
        ElseIf Integer.TryParse(answer, number) AndAlso number >= 1 AndAlso number <= choices.Length Then
            Params("Action") = choices(number - 1)
        Else
            Params("Action") = answer
        End If
        ' False is returned only for "cancel". Every other answer is accepted.
        Return True
    End Function
End Class
