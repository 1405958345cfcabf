' Stand-in for the host program's server: ISAFServer, ISAFConnect and ISAFObject over one SQLite
' database file (Mono.Data.Sqlite), created from the embedded schema.sql when the file is new.
' The host's own business logic (what a document does on AfterUpdate, its logging switches) is
' not rebuilt here.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFServer

    Public Class SQLiteServer
        Implements ISAFServer, IDisposable

        Private ReadOnly mConnection As SqliteConnection

        Public Sub New(DatabaseFile As String)
            Dim isNew As Boolean = Not File.Exists(DatabaseFile)
            mConnection = New SqliteConnection("Data Source=" & DatabaseFile)
            mConnection.Open()
            Execute("PRAGMA foreign_keys = ON")
            If isNew Then
                Using schema As New StreamReader(GetType(SQLiteServer).Assembly.GetManifestResourceStream("schema.sql"))
                    Execute(schema.ReadToEnd())
                End Using
            End If
        End Sub

        ''' <summary>Runs SQL whose values are passed as the parameters @p0, @p1, ...</summary>
        Public Function Execute(SQL As String, ParamArray Values() As Object) As Integer
            Using command As SqliteCommand = NewCommand(SQL, Values)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Scalar(SQL As String, ParamArray Values() As Object) As Object
            Using command As SqliteCommand = NewCommand(SQL, Values)
                Return command.ExecuteScalar()
            End Using
        End Function

        Friend Function Query(SQL As String, ParamArray Values() As Object) As SqliteDataReader
            Return NewCommand(SQL, Values).ExecuteReader()
        End Function

        Private Function NewCommand(SQL As String, Values() As Object) As SqliteCommand
            Dim command As New SqliteCommand(SQL, mConnection)
            For i As Integer = 0 To Values.Length - 1
                command.Parameters.AddWithValue("@p" & i, ToDatabase(Values(i)))
            Next
            Return command
        End Function

        ''' <summary>Dates are stored as ISO text, the form SQLDate writes.</summary>
        Private Shared Function ToDatabase(Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then
                Dim d As Date = CDate(Value)
                Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            End If
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            If TypeOf Value Is Decimal Then Return CDbl(Value)
            If TypeOf Value Is [Enum] Then Return Convert.ToInt64(Value)
            Return Value
        End Function

        Public Function InitObject(Source As String, Optional Columns As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.safSnapshot) As ISAFObject Implements ISAFServer.InitObject
            If Regex.IsMatch(Source, "^\s*select\b", RegexOptions.IgnoreCase) Then
                Return New SQLiteObject(Me, Regex.Match(Source, "\bfrom\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value, Source)
            End If
            Return New SQLiteObject(Me, Source, "SELECT * FROM " & Source & If(String.IsNullOrEmpty(Filter), "", " WHERE " & Filter))
        End Function

        ''' <summary>The stand-in has one language: the name comes back as it is.</summary>
        Public Function Translate(Name As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String Implements ISAFServer.Translate
            Return Name
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mConnection.Dispose()
        End Sub
    End Class

    ''' <summary>One user's connection to the stand-in server.</summary>
    Public Class SQLiteConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SQLiteServer
        Private ReadOnly mUserID As Integer

        Public Sub New(Server As SQLiteServer, UserID As Integer)
            mServer = Server
            mUserID = UserID
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        Public Function GetUserOption(IDUser As Integer, Section As String, Name As String, DefaultValue As Object, ForAllUsers As Boolean) As Object Implements ISAFConnect.GetUserOption
            Dim value As Object = mServer.Scalar("SELECT Value FROM UserOption WHERE IDSAFUser = @p0 AND Section = @p1 AND Name = @p2", IDUser, Section, Name)
            Return If(value Is Nothing OrElse IsDBNull(value), DefaultValue, value)
        End Function

        ''' <summary>Says whether the SQL ran; a failure is written to standard error, as a host log would keep it.</summary>
        Public Function ExecuteSQL(SQL As String, Mode As SQLExecuteEnum) As Boolean Implements ISAFConnect.ExecuteSQL
            Try
                mServer.Execute(SQL)
                Return True
            Catch ex As SqliteException
                Console.Error.WriteLine("ExecuteSQL: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Of the asked actions, those that are audited for the object.</summary>
        Public Function GetAudit(IDUser As Integer, ObjectType As String, ObjectName As String, ID As Integer, Actions As LogActionEnum) As LogActionEnum Implements ISAFConnect.GetAudit
            Dim audited As Object = mServer.Scalar("SELECT Actions FROM AuditSetting WHERE ObjectType = @p0 AND ObjectName = @p1", ObjectType, ObjectName)
            Return If(audited Is Nothing OrElse IsDBNull(audited), 0, CInt(audited)) And Actions
        End Function

        Public Sub WriteLog(Action As LogActionEnum, ObjectName As String, ID As Integer, Text As String, Details As String, Flags As Integer) Implements ISAFConnect.WriteLog
            mServer.Execute("INSERT INTO AuditLog (Action, ObjectName, IDObject, Text, Details, IDSAFUser, LogTime) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", Action, ObjectName, ID, Text, Details, mUserID, Now)
        End Sub
    End Class

    ''' <summary>The rows of one query, with a current row that can be read, changed, added and deleted.</summary>
    Public Class SQLiteObject
        Implements ISAFObject, ISAFFields

        Private ReadOnly mServer As SQLiteServer
        Private ReadOnly mTableName As String
        Private ReadOnly mRows As New DataTable
        Private ReadOnly mTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mChanged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mPosition As Integer
        Private mIsNew As Boolean
        Private mIsValid As Boolean = True
        Private mError As String = ""

        Friend Sub New(Server As SQLiteServer, TableName As String, SQL As String)
            mServer = Server
            mTableName = TableName
            Using reader As SqliteDataReader = Server.Query(SQL)
                For i As Integer = 0 To reader.FieldCount - 1
                    mRows.Columns.Add(reader.GetName(i), GetType(Object))
                    mTypes(reader.GetName(i)) = reader.GetDataTypeName(i)
                Next
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    ' Mono.Data.Sqlite gives REAL as Single; the exact value is the Double.
                    For i As Integer = 0 To reader.FieldCount - 1
                        If TypeOf values(i) Is Single Then values(i) = reader.GetDouble(i)
                    Next
                    mRows.Rows.Add(values)
                End While
            End Using
        End Sub

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPosition >= mRows.Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mPosition < 0 OrElse mRows.Rows.Count = 0
            End Get
        End Property

        Private ReadOnly Property CurrentRow As DataRow
            Get
                If EOF OrElse BOF Then Throw New InvalidOperationException("No current record in " & mTableName)
                Return mRows.Rows(mPosition)
            End Get
        End Property

        Public Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                Return CurrentRow(Name)
            End Get
            Set(value As Object)
                CurrentRow(Name) = If(value, DBNull.Value)
                mChanged.Add(mRows.Columns(Name).ColumnName)
            End Set
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return Me
            End Get
        End Property

        Public Function Exists(Name As String) As Boolean Implements ISAFFields.Exists
            Return mRows.Columns.Contains(Name)
        End Function

        ''' <summary>A column's type, or for "Link_" and a column name, the table that the column refers to.</summary>
        Public ReadOnly Property Item(Name As String) As ISAFField Implements ISAFFields.Item
            Get
                If Name.StartsWith("Link_", StringComparison.OrdinalIgnoreCase) Then
                    Dim linked As Object = mServer.Scalar("SELECT ""table"" FROM pragma_foreign_key_list(@p0) WHERE ""from"" = @p1 COLLATE NOCASE", mTableName, Name.Substring(5))
                    Return New SQLiteField(SAFDataType.eSAFInteger, Convert.ToString(linked))
                End If
                If Not Exists(Name) Then Throw New ArgumentException("No field " & Name & " in " & mTableName)
                Return New SQLiteField(FieldType(mTypes(Name)), "")
            End Get
        End Property

        Private Shared Function FieldType(DeclaredType As String) As SAFDataType
            Select Case If(DeclaredType, "").ToUpperInvariant()
                Case "INTEGER" : Return SAFDataType.eSAFInteger
                Case "REAL" : Return SAFDataType.eSAFDouble
                Case "NUMERIC" : Return SAFDataType.eSAFCurrency
                Case "DATE" : Return SAFDataType.eSAFDate
                Case "DATETIME" : Return SAFDataType.eSAFDateTime
                Case "BOOLEAN" : Return SAFDataType.eSAFBoolean
                Case Else : Return SAFDataType.eSAFString
            End Select
        End Function

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return mIsValid
            End Get
        End Property

        ''' <summary>Why the last Update failed.</summary>
        Public ReadOnly Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Return If((Attribute And ISAFObjectAttributeEnum.eSAFObjectInvalidReason) <> 0, mError, "")
            End Get
        End Property

        Public Sub NextRec() Implements ISAFObject.NextRec
            mPosition += 1
            mIsNew = False
            mChanged.Clear()
        End Sub

        Public Sub AddNew() Implements ISAFObject.AddNew
            mRows.Rows.Add(mRows.NewRow())
            mPosition = mRows.Rows.Count - 1
            mIsNew = True
            mChanged.Clear()
        End Sub

        ''' <summary>Inserts a new row, giving its ID back, or writes the changed fields of a read row by its ID.</summary>
        Public Sub Update() Implements ISAFObject.Update
            Dim row As DataRow = CurrentRow
            Dim names As New List(Of String)(mChanged)
            names.Remove("ID")
            Dim values As New List(Of Object)
            For Each name As String In names
                values.Add(row(name))
            Next
            Try
                If mIsNew Then
                    If CLng(mServer.Scalar("SELECT COUNT(*) FROM pragma_foreign_key_list(@p0) WHERE ""from"" = 'ID' AND ""table"" = 'GDocument'", mTableName)) > 0 Then
                        mServer.Execute("INSERT INTO GDocument (DocName) VALUES (@p0)", mTableName)
                        names.Add("ID")
                        values.Add(mServer.Scalar("SELECT last_insert_rowid()"))
                    End If
                    mServer.Execute("INSERT INTO " & mTableName & If(names.Count = 0, " DEFAULT VALUES", " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"), values.ToArray())
                    row("ID") = mServer.Scalar("SELECT last_insert_rowid()")
                    mIsNew = False
                ElseIf names.Count > 0 Then
                    values.Add(row("ID"))
                    mServer.Execute("UPDATE " & mTableName & " SET " & String.Join(", ", names.Select(Function(n, i) n & " = @p" & i)) & " WHERE ID = @p" & names.Count, values.ToArray())
                End If
                mChanged.Clear()
                mIsValid = True
                mError = ""
            Catch ex As SqliteException
                mIsValid = False
                mError = ex.Message
            End Try
        End Sub

        Public Sub Delete() Implements ISAFObject.Delete
            mServer.Execute("DELETE FROM " & mTableName & " WHERE ID = @p0", CurrentRow("ID"))
        End Sub

        ''' <summary>The host's own business logic ("AfterUpdate", "DisableLogging", "EnableLogging"): the stand-in does nothing.</summary>
        Public Function Execute(Action As String, Params As ISAFParams, Flags As Integer) As Object Implements ISAFObject.Execute
            Return Nothing
        End Function
    End Class

    Public Class SQLiteField
        Implements ISAFField

        Private ReadOnly mType As SAFDataType
        Private ReadOnly mLinkObject As String

        Friend Sub New(FieldType As SAFDataType, LinkObject As String)
            mType = FieldType
            mLinkObject = LinkObject
        End Sub

        Public ReadOnly Property FType As SAFDataType Implements ISAFField.FType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property LinkObject As String Implements ISAFField.LinkObject
            Get
                Return mLinkObject
            End Get
        End Property
    End Class

End Namespace
