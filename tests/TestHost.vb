Imports System.IO
Imports System.Windows.Forms
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFServer
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the start (example/) on a scratch database and import file, answers its questions from a
''' script, and closes the results window as a person would.
''' </summary>
Public Class TestHost
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pdimport-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DatabaseFile As String
    Public Output As String = ""
    Public Shown As String

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("et-EE")
        Directory.CreateDirectory(Folder)
        DatabaseFile = Path.Combine(Folder, "saf.db")
        Using server As New SQLiteServer(DatabaseFile)
            server.Execute("INSERT INTO GRUnit (Code) VALUES ('tk')")
            For Each docName As String In {"SDInvoice", "PDInvoice", "BDBookingO"}
                SetOption(server, docName, "GRDocType", "1")
                SetOption(server, docName, "GRDocSeries", "1")
            Next
        End Using
    End Sub

    Private Shared Sub SetOption(server As SQLiteServer, Section As String, Name As String, Value As String)
        server.Execute("INSERT INTO UserOption (IDSAFUser, Section, Name, Value) VALUES (1, @p0, @p1, @p2)", Section, Name, Value)
    End Sub

    ''' <summary>Runs SQL against the database between runs.</summary>
    Public Sub Execute(SQL As String, ParamArray Values() As Object)
        Using server As New SQLiteServer(DatabaseFile)
            server.Execute(SQL, Values)
        End Using
    End Sub

    ''' <summary>Reads one value back from the database.</summary>
    Public Function Scalar(SQL As String) As Object
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & DatabaseFile)
            connection.Open()
            Using command As New Mono.Data.Sqlite.SqliteCommand(SQL, connection)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function FilePath(Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    ''' <summary>Writes the import file with CRLF rows, as the importers split them.</summary>
    Public Function WriteFile(Name As String, ParamArray Rows() As String) As String
        File.WriteAllText(FilePath(Name), String.Join(vbCrLf, Rows))
        Return FilePath(Name)
    End Function

    ''' <summary>Runs the start with the importer on the file, or the file on Plugin as the host hands it over; Answers are typed in as lines.</summary>
    Public Function Run(Importer As String, FileName As String, Optional Answers As String = "", Optional Language As String = "English", Optional Plugin As ISAFImportExportNET = Nothing) As Integer
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        Shown = CType(form, Mellaria.SAF.SAFCompNET.frmImpMessagesBase).Messages
                                        form.Close()
                                    Next
                                End Sub
        closer.Start()
        Dim output As New StringWriter
        Dim oldIn As TextReader = Console.In, oldOut As TextWriter = Console.Out
        Console.SetIn(New StringReader(Answers))
        Console.SetOut(output)
        Try
            If Plugin Is Nothing Then Return Example.Program.Main({DatabaseFile, Importer, FileName, Language})
            Using server As New SQLiteServer(DatabaseFile)
                Plugin.ImportData(New SQLiteConnect(server, 1), FileName.Replace("/"c, "\"c))
            End Using
            Return 0
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
            closer.Dispose()
            Me.Output = output.ToString()
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
