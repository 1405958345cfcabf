Imports Mellaria.SAF.SAFPDImportNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFServer
Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit
Imports S = Mellaria.SAF.SAFPDImportNET.UIStrings.safStrings

''' <summary>The shared rules under the importers: UI texts, field cleaning, register lookups, units and terms.</summary>
Public Class RulesTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so the plugin is fresh each time. The
    ''' Globals it fills are shared, which is why tests run one at a time under the assembly's
    ''' disabled parallelization.
    ''' </summary>
    Private ReadOnly mPlugin As ISAFPluginNET = New DefaultPlugin

    ''' <summary>Loads the texts in the language as the host does, through CreatePlugin.</summary>
    Private Sub UseLanguage(Language As SAFLanguageEnum)
        ' The importer returned is dropped; only loading the language's texts matters, and later
        ' SStr calls read them.
        mPlugin.CreatePlugin("PDImport", Language)
    End Sub

    ''' <summary>Sets the globals as ImportData does.</summary>
    Private Sub Connect(server As SQLiteServer)
        ' English texts are loaded first so the log entries checked later, such as "Added
        ' GRCompany: O'Neil", come out in English.
        UseLanguage(SAFLanguageEnum.SAFEnglish)
        ' The register helpers read these Globals, and each test replaces them all, so none points
        ' at an earlier test's database.
        Globals.mSAFConnect = New SQLiteConnect(server, 1)
        Globals.mSAFServer = Globals.mSAFConnect.Parent
        ' The log set ignores case, so lines that differ only in case are kept once.
        Globals.mLogCol = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' TestHost's constructor inserts the "tk" row, so every scratch database has it; articles
        ' that GetRegisterID adds take this ID.
        Globals.mDefaultIDGRUnit = CInt(server.InitObject("Select ID from GRUnit where Code='tk'").Field("ID"))
    End Sub

    Private Shared Function NewID(server As SQLiteServer, SQL As String) As Integer
        server.Execute(SQL)
        ' last_insert_rowid belongs to one connection, so it must run on the same server object
        ' that did the insert.
        Return CInt(server.InitObject("SELECT last_insert_rowid() AS ID").Field("ID"))
    End Function

    <Fact>
    Public Sub SStrFillsMarkersInOrder()
        UseLanguage(SAFLanguageEnum.SAFEnglish)
        ' SStr looks the ID up in the loaded language and fills each %s marker with the next
        ' parameter, left to right.
        Assert.Equal("Missing field Amount", UIStrings.SStr(S.str_FieldMissing, "Amount"))
        ' No parameters: the markers stay.
        Assert.Equal("Missing field %s", UIStrings.SStr(S.str_FieldMissing))
        ' Fewer parameters than markers: the unfilled markers are dropped.
        Assert.Equal("PDImport invoices file (*X.txt)|*.txt", UIStrings.SStr(S.str52FileMask, "X"))
        ' More parameters than markers: the extra ones are appended.
        Assert.Equal("Missing field AB", UIStrings.SStr(S.str_FieldMissing, "A", "B"))
    End Sub

    <Fact>
    Public Sub SStrFollowsTheLanguageAndFallsBackToEnglish()
        UseLanguage(SAFLanguageEnum.SAFEstonian)
        ' SStr uses whichever language CreatePlugin loaded last, so UseLanguage must come before
        ' the lookups it is meant to affect.
        Assert.Equal("Lisatud", UIStrings.SStr(S.str_Added))
        Assert.Equal("SAFis puudub väli nimega Summa", UIStrings.SStr(S.str_FieldMissing, "Summa"))
        ' Russian entries are empty and take the English text.
        UseLanguage(SAFLanguageEnum.SAFRussian)
        Assert.Equal("Added", UIStrings.SStr(S.str_Added))
        UseLanguage(SAFLanguageEnum.SAFUnknownLanguage)
        Assert.Equal("Added", UIStrings.SStr(S.str_Added))
        ' A language value past Russian is not an index: English.
        UseLanguage(SAFLanguageEnum.safDefault)
        Assert.Equal("Added", UIStrings.SStr(S.str_Added))
    End Sub

    <Fact>
    Public Sub SStrGivesTextInsideTheRangeOnly()
        UseLanguage(SAFLanguageEnum.SAFEnglish)
        ' str_First and str_Last only bound the range; every ID strictly between them has English
        ' text.
        For id As Integer = S.str_First + 1 To S.str_Last - 1
            Assert.NotEqual("", UIStrings.SStr(CType(id, S)))
        Next
        ' The bounds themselves, IDs past the end and negative IDs all give an empty string, not
        ' an exception.
        Assert.Equal("", UIStrings.SStr(S.str_First))
        Assert.Equal("", UIStrings.SStr(S.str_Last))
        Assert.Equal("", UIStrings.SStr(CType(S.str_Last + 5, S)))
        Assert.Equal("", UIStrings.SStr(CType(-1, S)))
    End Sub

    <Fact>
    Public Sub FieldToTextCleansFileValues()
        ' Nothing, DBNull and the text "0" all come out empty, so a zero in a file reads like a
        ' missing value.
        Assert.Equal("", Globals.FieldToText(Nothing))
        Assert.Equal("", Globals.FieldToText(DBNull.Value))
        Assert.Equal("", Globals.FieldToText("0"))
        ' Outer spaces are trimmed and then one pair of surrounding quotes is removed; the spaces
        ' inside the quotes stay, as " A " shows.
        Assert.Equal("ABC", Globals.FieldToText("  ""ABC"" "))
        Assert.Equal(" A ", Globals.FieldToText(""" A """))
        ' A value of just two quote characters comes back as it is.
        Assert.Equal("""""", Globals.FieldToText(""""""))
    End Sub

    <Fact>
    Public Sub GetRegisterIDByCode()
        Using host As New TestHost, server As New SQLiteServer(host.DatabaseFile)
            ' GetRegisterID works through Globals.mSAFConnect, so Connect must run first.
            Connect(server)
            Dim c1 As Integer = NewID(server, "INSERT INTO GRCompany (Code, Name) VALUES ('C1', 'One')")
            Assert.Equal(c1, Globals.GetRegisterID("GRCompany", "C1"))
            ' With NotAdd True, a missing code gives 0 and adds no row, as the count of 2 below
            ' confirms.
            Assert.Equal(0, Globals.GetRegisterID("GRCompany", "O'Neil", "Code", True))
            ' An empty name variable is filled with the code, and the new entry takes it.
            Dim name As String = ""
            ' The name argument comes back holding the code, so it is passed by reference.
            Dim added As Integer = Globals.GetRegisterID("GRCompany", "O'Neil", "Code", False, name)
            Assert.Equal("O'Neil", name)
            Assert.Equal("O'Neil", host.Scalar("SELECT Name FROM GRCompany WHERE ID = " & added))
            Assert.Contains("Added GRCompany: O'Neil", Globals.mLogCol)
            ' A second lookup finds the added row instead of adding again, which leaves two rows:
            ' C1 and O'Neil.
            Assert.Equal(added, Globals.GetRegisterID("GRCompany", "O'Neil"))
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM GRCompany"))
            ' Another field name finds nothing.
            Assert.Equal(0, Globals.GetRegisterID("GRCompany", "C1", "DXCode"))
        End Using
    End Sub

    <Fact>
    Public Sub GetRegisterIDByExportCode()
        Using host As New TestHost, server As New SQLiteServer(host.DatabaseFile)
            Connect(server)
            Dim unit As Integer = Globals.mDefaultIDGRUnit
            Dim byExport As Integer = NewID(server, "INSERT INTO GRArticle (Code, ExportCode) VALUES ('A1', 'E1')")
            Dim byCode As Integer = NewID(server, "INSERT INTO GRArticle (Code) VALUES ('C2')")
            Dim byDX As Integer = NewID(server, "INSERT INTO GRArticle (Code, DXCode) VALUES ('A5', 'D5')")
            ' C3 and A6 already hold an ExportCode; C4 and A7 stay free for the adding case
            ' further down.
            server.Execute("INSERT INTO GRArticle (Code, ExportCode) VALUES ('C3', 'X3')")
            server.Execute("INSERT INTO GRArticle (Code, DXCode, ExportCode) VALUES ('A6', 'D6', 'X6')")
            server.Execute("INSERT INTO GRArticle (Code) VALUES ('C4')")
            server.Execute("INSERT INTO GRArticle (Code, DXCode) VALUES ('A7', 'D7')")

            ' A direct ExportCode match returns that row and changes nothing.
            Assert.Equal(byExport, Globals.GetRegisterID("GRArticle", "E1", "ExportCode", True))
            ' With NotAdd, a match by Code or DXCode gets an empty ExportCode filled; a filled one is left and gives 0.
            Assert.Equal(byCode, Globals.GetRegisterID("GRArticle", "C2", "ExportCode", True))
            Assert.Equal("C2", host.Scalar("SELECT ExportCode FROM GRArticle WHERE ID = " & byCode))
            Assert.Equal(byDX, Globals.GetRegisterID("GRArticle", "D5", "ExportCode", True))
            Assert.Equal("D5", host.Scalar("SELECT ExportCode FROM GRArticle WHERE ID = " & byDX))
            ' C3 matches by Code, but its ExportCode X3 is already set, so the lookup gives 0.
            Assert.Equal(0, Globals.GetRegisterID("GRArticle", "C3", "ExportCode", True))
            Assert.Equal(0, Globals.GetRegisterID("GRArticle", "D6", "ExportCode", True))
            ' Both existing ExportCodes must still be there, so neither D6 nor C3 overwrote
            ' anything.
            Assert.Equal("X3X6", host.Scalar("SELECT group_concat(ExportCode, '') FROM GRArticle WHERE Code IN ('C3', 'A6')"))
            ' N8 matches nothing, and with NotAdd no row is made.
            Assert.Equal(0, Globals.GetRegisterID("GRArticle", "N8", "ExportCode", True))

            ' With adding allowed, a match by Code or DXCode gives a new article with the _PDImport suffix.
            For Each value As String In {"C4", "D7"}
                ' Without NotAdd, a Code or DXCode match makes a new article. For C4 that gives
                ' code and name C4_PDImport, ExportCode C4, QuantityType B and the default unit,
                ' and the matched row stays as it was.
                Dim id As Integer = Globals.GetRegisterID("GRArticle", value, "ExportCode")
                Assert.Equal(value & "_PDImport|" & value & "_PDImport|" & value & "|B|" & unit,
                             host.Scalar("SELECT Code || '|' || Name || '|' || ExportCode || '|' || QuantityType || '|' || IDGRUnit FROM GRArticle WHERE ID = " & id))
                Assert.Contains("Added GRArticle: " & value & "_PDImport", Globals.mLogCol)
            Next
            ' No match at all: a new article under the code itself.
            Dim n8 As Integer = Globals.GetRegisterID("GRArticle", "N8", "ExportCode", False, "Nail")
            Assert.Equal("N8|Nail|N8|B|" & unit, host.Scalar("SELECT Code || '|' || Name || '|' || ExportCode || '|' || QuantityType || '|' || IDGRUnit FROM GRArticle WHERE ID = " & n8))
            Assert.Contains("Added GRArticle: N8", Globals.mLogCol)
        End Using
    End Sub

    <Fact>
    Public Sub UnitRelationFollowsTheChainBothWays()
        Using host As New TestHost, server As New SQLiteServer(host.DatabaseFile)
            Connect(server)
            Dim piece As Integer = Globals.mDefaultIDGRUnit
            ' Units chain through IDFirst and Relation: a box holds 12 pieces, a pallet 10 boxes.
            Dim box As Integer = NewID(server, "INSERT INTO GRUnit (Code, IDFirst, Relation) VALUES ('box', " & piece & ", 12)")
            Dim pallet As Integer = NewID(server, "INSERT INTO GRUnit (Code, IDFirst, Relation) VALUES ('pallet', " & box & ", 10)")
            Dim kg As Integer = NewID(server, "INSERT INTO GRUnit (Code) VALUES ('kg')")

            ' Going from pallet to piece multiplies along the chain, 10 × 12 = 120. Nine decimals
            ' allow for floating division.
            Assert.Equal(120.0, Globals.GetUnitRelation(pallet, piece), 9)
            ' The reverse direction divides, so piece to box is 1/12.
            Assert.Equal(1 / 12, Globals.GetUnitRelation(piece, box), 9)
            ' Down through a child of the source.
            Assert.Equal(1 / 120, Globals.GetUnitRelation(piece, pallet), 9)
            ' kg has no link to the pallet chain, and unit 0 is no unit at all; both give 1, so a
            ' quantity passes unchanged.
            Assert.Equal(1.0, Globals.GetUnitRelation(kg, pallet))
            Assert.Equal(1.0, Globals.GetUnitRelation(0, box))
            ' BaseQuantity multiplies by the relation: 3 pallets × 120 = 360 pieces, and 3 pieces
            ' × 1/12 = 0.25 boxes.
            Assert.Equal(360.0, Globals.BaseQuantity(pallet, piece, 3.0), 9)
            Assert.Equal(0.25, Globals.BaseQuantity(piece, box, 3.0), 9)
        End Using
    End Sub

    <Fact>
    Public Sub VTermPaymentTakesTheLongestTerm()
        Using host As New TestHost, server As New SQLiteServer(host.DatabaseFile)
            Connect(server)
            Dim term As Integer = NewID(server, "INSERT INTO GRTermPayment (Code) VALUES ('T30')")
            ' The term has two rows, 30 days at 0.5 and 10 days at 0.1; the one with the longest
            ' PromptTime wins.
            server.Execute("INSERT INTO GRTermPaymentRow (IDGRTermPayment, PromptTime, PenaltyPercent) VALUES (" & term & ", 30, 0.5), (" & term & ", 10, 0.1)")
            ' Both start with values no result would give, so the assertions show they are written
            ' back by reference.
            Dim prompt As Date = #1/1/2000#, penalty As Double = 9
            ' The prompt is the given date plus 30 days, and the penalty is that row's 0.5. The
            ' call returns False both here and for the term with no rows.
            Assert.False(Globals.VTermPayment(term, #1/1/2024#, prompt, penalty))
            Assert.Equal(#1/31/2024#, prompt)
            Assert.Equal(0.5, penalty)
            ' A term without rows leaves both as they were.
            Assert.False(Globals.VTermPayment(term + 1, #6/1/2024#, prompt, penalty))
            ' No rows exist for term + 1, so the values from the previous call remain.
            Assert.Equal(#1/31/2024#, prompt)
            Assert.Equal(0.5, penalty)
        End Using
    End Sub
End Class
