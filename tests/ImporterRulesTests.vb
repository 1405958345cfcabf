Imports System.IO
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFPDImportNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

''' <summary>
''' The importers' rules run through the start: the row checks, the setups that stop a run, the
''' two passes and the answers to a duplicate document.
''' </summary>
Public Class ImporterRulesTests

    ''' <summary>
    ''' Every rules test starts from a host with a base currency, which the invoice imports look up;
    ''' callers dispose of it with Using.
    ''' </summary>
    Private Shared Function NewHost() As TestHost
        Dim host As New TestHost
        host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
        Return host
    End Function

    ''' <summary>
    ''' Reads any single value as Long: counts and, in the booking test, document IDs.
    ''' </summary>
    Private Shared Function Count(host As TestHost, SQL As String) As Long
        Return CLng(host.Scalar(SQL))
    End Function

    Private Shared Function Occurrences(Text As String, Part As String) As Integer
        ' Escapes Part so it matches literally, since "Action [Add]:" would otherwise be read as a
        ' character class; the count is of non-overlapping matches.
        Return Regex.Matches(Text, Regex.Escape(Part)).Count
    End Function

    ''' <summary>A PD52Import fixed-width row: the fields at their columns, the rest blank.</summary>
    Private Shared Function Pd52Row(Partner As String, DealDate As String, DocDate As String, DocNo As String, Amount As String, Article As String, Quantity As String) As String
        ' Widths add up to fixed 1-based columns, the same as Row52 in ImportTests: partner 1–4,
        ' deal date 5–12, document date 21–28, number 46–51, amount right-aligned in 99–109,
        ' article 110–115 and quantity right-aligned in 153–162, with text from 163. PadRight
        ' never cuts, so an overlong value shifts every later field.
        Return Partner.PadRight(4) & DealDate.PadRight(8) & Space(8) & DocDate.PadRight(8) & Space(17) & DocNo.PadRight(6) & Space(47) &
               Amount.PadLeft(11) & Article.PadRight(6) & Space(37) & Quantity.PadLeft(10) & "Row text"
    End Function

    Private Shared Sub AssertStopped(host As TestHost, Importer As String, File As String, Message As String)
        ' No answer text is given, so a setup check must stop the run without asking.
        host.Run(Importer, File)
        Assert.Contains(Message, host.Output)
        ' The missing .old shows the input was left in place, and the file name labels a failing
        ' assertion.
        Assert.False(IO.File.Exists(File & ".old"), File)
    End Sub

    <Fact>
    Public Sub PDImportReportsEachBadRowAndWritesTheGoodOne()
        Using host As TestHost = NewHost()
            ' The header is row 1: row 2 is clean, rows 3 to 8 each carry one fault, INV-8 spans
            ' rows 9 and 10, and row 11 is empty.
            Dim file As String = host.WriteFile("XM01.txt",
                "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa",
                "C001;INV-1;15.01.2024;ART1;1;10.00",
                "C001;INV-2;;ART1;1;10.00",
                "C001;;15.01.2024;ART1;1;10.00",
                ";INV-4;15.01.2024;ART1;1;10.00",
                "C001;INV-5;15.01.2024;;1;10.00",
                "C001;INV-6;15.01.2024;ART1;0;0",
                "C001;INV-7;15.01.2024;ART1;1",
                "C001;INV-8;15.01.2024;ART1;1;7.00",
                "C001;INV-8;15.01.2024;ART2;1;3.00",
                "")
            ' The database refuses INV-8's first row, so INV-8 is deleted although its second row was written.
            host.Execute("CREATE TRIGGER RejectRow BEFORE INSERT ON SDInvoiceRow WHEN NEW.Amount = 7 BEGIN SELECT RAISE(ABORT, 'rejected'); END")
            ' The trigger aborts only the insert whose Amount is 7, INV-8's first row.
            host.Run("PDImport", file)
            ' Row checks alone ask nothing: the second pass runs at once.
            Assert.DoesNotContain("Ignore errors", host.Output)
            Dim log As String = IO.File.ReadAllText(host.FilePath("XM01.err"))
            ' Each message is both shown and logged. Row 7 shows that quantity 0 with amount 0
            ' counts as empty, and row 8 has five fields where the header has six.
            For Each expected As String In {"Row:2 OK!", "Row:3 Document date is missing or represented in wrong format!",
                                            "Row:4 Document number is empty!", "Row:5 Customer code is empty!",
                                            "Row:6 Article code is empty!", "Row:7 Quantity and amount are empty!",
                                            "Row:8 Invalid fields count!", "Row:9 Error on inserting record!"}
                Assert.Contains(expected, host.Shown)
                Assert.Contains(expected, log)
            Next
            ' The empty last row is passed over without a line.
            Assert.DoesNotContain("Row:11", host.Shown)
            ' Of all the rows, only INV-1 with its single row remains.
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM SDInvoiceRow"))
            ' The file is renamed although rows failed, so a run with row errors still finishes.
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportStopsOnItsSetupChecks()
        Using host As TestHost = NewHost()
            Dim header As String = "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa"
            Dim row As String = "C001;INV-1;15.01.2024;ART1;1;10.00"
            ' The second filename letter picks the document kind; Z is refused, and the message
            ' also goes to the log.
            AssertStopped(host, "PDImport", host.WriteFile("XZ01.txt", header, row), "Second symbol in filename should be 'M', 'O' or 'J'")
            Assert.Contains("Second symbol in filename", IO.File.ReadAllText(host.FilePath("XZ01.err")))

            ' The booking columns with the booking option need the booking order's type.
            host.Execute("INSERT INTO UserOption (IDSAFUser, Section, Name, Value) VALUES (1, 'Import', 'SDInvoice.CreateBDBookingO', 'True')")
            ' Each deletion stays in force for the rest of the test, so every later file must be
            ' stopped by its own check.
            host.Execute("DELETE FROM UserOption WHERE Section = 'BDBookingO' AND Name = 'GRDocType'")
            AssertStopped(host, "PDImport", host.WriteFile("XM01.txt", header & ";RealKonto;RealKoht;ReatKonto;ReatKoht;ArtKonto;ArtKoht;Vksumma", row & ";4000;;2000;;3000;;12.00"),
                          "BDBookingO - Err_DocTypeMissing")

            host.Execute("DELETE FROM UserOption WHERE Section = 'PDInvoice' AND Name = 'GRDocType'")
            ' J goes to purchase invoices, so the missing PDInvoice type stops it; the later XM
            ' files write sales invoices instead.
            AssertStopped(host, "PDImport", host.WriteFile("XJ01.txt", header, row), "PDInvoice - Err_DocTypeMissing")
            host.Execute("DELETE FROM UserOption WHERE Section = 'SDInvoice' AND Name = 'GRDocSeries'")
            ' XM02 has no booking columns, so the booking type deleted above is not needed, and
            ' the missing sales-invoice series stops it.
            AssertStopped(host, "PDImport", host.WriteFile("XM02.txt", header, row), "SDInvoice - Err_DocSeriesMissing")
            host.Execute("DELETE FROM GRUnit")
            ' The SDInvoice series is still missing here as well; the test only requires the unit
            ' message to appear.
            AssertStopped(host, "PDImport", host.WriteFile("XM03.txt", header, row), "Default unit is missing")
            ' None of the stopped runs wrote a document.
            Assert.Equal(0L, Count(host, "SELECT COUNT(*) FROM GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportAsksAfterTheFirstPassAndWritesOnlyWhenAccepted()
        Using host As TestHost = NewHost()
            ' Account 9999 is not in BRAccount and U_Note names a field the importer lacks, while
            ' row 3's empty Konto is no error.
            Dim rows As String() = {"Yksus;DokNr;VormKuup;Konto;Artikkel;Kogus;Summa;U_Note",
                                    "C001;INV-1;15.01.2024;9999;ART1;1;10.00;x",
                                    "C001;INV-2;15.01.2024;;ART1;1;5.00;y"}
            Dim file As String = host.WriteFile("XM01.txt", rows)
            ' Answering n writes nothing and leaves the file unrenamed, yet the first pass has
            ' already logged its errors.
            host.Run("PDImport", file, "n" & vbLf)
            Assert.Contains("Ignore errors and continue import?", host.Output)
            Assert.Contains("Missing field U_Note", host.Output)
            Assert.Equal(0L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))
            Assert.False(IO.File.Exists(file & ".old"))
            Assert.Null(host.Shown)
            Assert.Contains("Missing BRAccount: 9999", IO.File.ReadAllText(host.FilePath("XM01.err")))

            ' The same file, now accepted: the faulty row is still reported and not written, and
            ' the clean one is written.
            host.Run("PDImport", file, "y" & vbLf)
            Assert.Contains("Row:2 Missing BRAccount: 9999", host.Shown)
            Assert.Contains("Row:3 OK!", host.Shown)
            ' group_concat over a single row gives just that number, so INV-2 is the only invoice.
            Assert.Equal("INV-2", host.Scalar("SELECT group_concat(SourceDocNo) FROM SDInvoice"))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    ''' <summary>
    ''' Imports four invoices (the first with two rows), then the same file twice more: Skip (by
    ''' number), Add (by text), Add all (by number) and a fourth added unasked; then the default
    ''' Skip and Skip all.
    ''' </summary>
    Private Shared Sub CheckDuplicateAnswers(Importer As String, Name As String, Rows As String())
        Using host As TestHost = NewHost()
            ' The first run meets no duplicate and needs no answers; it writes four invoices from
            ' five rows.
            host.Run(Importer, host.WriteFile(Name, Rows))
            Assert.Equal(4L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))

            ' One answer per question: three questions in all, since after Add all the fourth
            ' invoice is not asked about.
            host.Run(Importer, host.WriteFile(Name, Rows), "3" & vbLf & "Add" & vbLf & "2" & vbLf)
            Assert.Equal(3, Occurrences(host.Output, "Document already exists"))
            ' After Add the next question offers Add.
            Assert.Contains("Action [Add]:", host.Output)
            ' 4 + 3 = 7 invoices and 5 + 3 = 8 rows, because the skipped first invoice is the one
            ' with two rows.
            Assert.Equal(7L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(8L, Count(host, "SELECT COUNT(*) FROM SDInvoiceRow"))
            ' Every row, also a later row and a row of an added duplicate, carries its invoice's company.
            Assert.Equal(0L, Count(host, "SELECT COUNT(*) FROM SDInvoiceRow R JOIN SDInvoice I ON I.ID = R.IDSDInvoice WHERE R.IDGRCompany IS NOT I.IDGRCompany"))
            ' Only the first run's copy of the number ending in 1 is stored.
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM SDInvoice WHERE SourceDocNo LIKE '%1'"))
            ' The two Skipped lines are the two rows of the skipped first invoice.
            Assert.Equal(2, Occurrences(host.Shown, "Skipped"))

            ' An empty answer takes the offered default, Skip, for the first invoice, and 4 skips
            ' all the rest, so only two questions are asked.
            host.Run(Importer, host.WriteFile(Name, Rows), vbLf & "4" & vbLf)
            Assert.Contains("Action [Skip]:", host.Output)
            Assert.Equal(2, Occurrences(host.Output, "Document already exists"))
            Assert.Equal(7L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))
            ' 2 rows of the first invoice + 1 each for the other three = 5; the earlier run's two
            ' are not counted, so Shown holds only the last run's lines.
            Assert.Equal(5, Occurrences(host.Shown, "Skipped"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportAnswersToADuplicateInvoice()
        ' Rows 2 and 3 share INV-1, giving four invoices from five rows.
        CheckDuplicateAnswers("PDImport", "XM01.txt", {"Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa",
            "C001;INV-1;15.01.2024;ART1;1;1.00", "C001;INV-1;15.01.2024;ART2;1;2.00", "C001;INV-2;15.01.2024;ART1;1;3.00",
            "C001;INV-3;15.01.2024;ART1;1;4.00", "C001;INV-4;15.01.2024;ART1;1;5.00"})
    End Sub

    <Fact>
    Public Sub PD52ImportAnswersToADuplicateInvoice()
        ' No header here: D1 to D4 take the places of INV-1 to INV-4, with D1 on the first two
        ' rows.
        CheckDuplicateAnswers("PD52Import", "AM000001.txt", {Pd52Row("C001", "15.01.24", "15.01.24", "D1", "1.00", "ART1", "1"),
            Pd52Row("C001", "15.01.24", "15.01.24", "D1", "2.00", "ART2", "1"), Pd52Row("C001", "15.01.24", "15.01.24", "D2", "3.00", "ART1", "1"),
            Pd52Row("C001", "15.01.24", "15.01.24", "D3", "4.00", "ART1", "1"), Pd52Row("C001", "15.01.24", "15.01.24", "D4", "5.00", "ART1", "1")})
    End Sub

    <Fact>
    Public Sub PDImportRecreatesTheBookingOrderOfADuplicateInvoice()
        Using host As TestHost = NewHost()
            ' Turns on both booking-order options for user 1, so the booking order of a duplicate
            ' invoice can be made again.
            For Each optionName As String In {"SDInvoice.CreateBDBookingO", "SDInvoice.ReCreateBDBookingO"}
                ' Execute passes optionName as the @p0 parameter.
                host.Execute("INSERT INTO UserOption (IDSAFUser, Section, Name, Value) VALUES (1, 'Import', @p0, 'True')", optionName)
            Next
            ' RealKonto 4000, ReatKonto 2000 and ArtKonto 3000 must exist, as a missing account is
            ' an error.
            host.Execute("INSERT INTO BRAccount (Code) VALUES ('4000'), ('2000'), ('3000')")
            Dim rows As String() = {"Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa;RealKonto;RealKoht;ReatKonto;ReatKoht;ArtKonto;ArtKoht;Vksumma",
                                    "C001;INV-1;15.01.2024;ART1;1;10.00;4000;;2000;;3000;;12.00"}
            host.Run("PDImport", host.WriteFile("XM01.txt", rows))
            ' Count reads the single ID of each table's only row.
            Dim invoiceID As Long = Count(host, "SELECT ID FROM SDInvoice")
            Dim oldBooking As Long = Count(host, "SELECT ID FROM BDBookingO")

            ' The answer is given as its menu text, and the menu also lists the variant for all
            ' duplicates.
            host.Run("PDImport", host.WriteFile("XM01.txt", rows), "Recreate booking order" & vbLf)
            Assert.Contains("6. Recreate all booking orders", host.Output)
            Dim newBooking As Long = Count(host, "SELECT ID FROM BDBookingO")
            Assert.NotEqual(oldBooking, newBooking)
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM BDBookingO"))
            ' The old order's GDocument row is gone, so it was deleted and not kept beside the new
            ' one.
            Assert.Equal(0L, Count(host, "SELECT COUNT(*) FROM GDocument WHERE ID = " & oldBooking))
            Assert.Equal(newBooking, Count(host, "SELECT IDBDBookingO FROM BDBookingORow"))
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM BDBookingORow"))
            ' The only relation now points from the invoice to the new order.
            Assert.Equal(newBooking, Count(host, "SELECT IDNextDoc FROM GDocRel WHERE IDPrevDoc = " & invoiceID))
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM GDocRel"))
            ' The invoice itself is kept as it was.
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM SDInvoiceRow"))
        End Using
    End Sub

    <Fact>
    Public Sub PD52ImportReportsEachBadRowAndWritesTheGoodOne()
        Using host As TestHost = NewHost()
            ' There is no header, so rows are numbered from 1, and row 7 carries D1 again, the
            ' number of row 1.
            Dim file As String = host.WriteFile("AM000001.txt",
                Pd52Row("C001", "15.01.24", "15.01.24", "D1", "10.00", "ART1", "1"),
                Pd52Row("C001", "", "", "D2", "10.00", "ART1", "1"),
                Pd52Row("C001", "15.01.24", "15.01.24", "", "10.00", "ART1", "1"),
                Pd52Row("", "15.01.24", "15.01.24", "D4", "10.00", "ART1", "1"),
                Pd52Row("C001", "15.01.24", "15.01.24", "D5", "10.00", "", "1"),
                Pd52Row("C001", "15.01.24", "15.01.24", "D6", "0", "ART1", "0"),
                Pd52Row("C001", "15.01.24", "15.01.24", "D1", "7.00", "ART2", "1"))
            host.Execute("CREATE TRIGGER RejectRow BEFORE INSERT ON SDInvoiceRow WHEN NEW.Amount = 7 BEGIN SELECT RAISE(ABORT, 'rejected'); END")
            host.Run("PD52Import", file)
            ' Row 6 has amount 0 and quantity 0, which count as empty.
            For Each expected As String In {"Row:1 OK!", "Row:2 Document date is missing or represented in wrong format!",
                                            "Row:3 Document number is empty!", "Row:4 Customer code is empty!",
                                            "Row:5 Article code is empty!", "Row:6 Quantity and amount are empty!",
                                            "Row:7 Error on inserting record!"}
                Assert.Contains(expected, host.Shown)
            Next
            Assert.Contains("Row:6 Quantity", IO.File.ReadAllText(host.FilePath("AM000001.err")))
            ' Only row 1's 10.00 is written, and D1 stays one invoice.
            Assert.Equal(10.0, host.Scalar("SELECT SUM(Amount) FROM SDInvoiceRow"))
            Assert.Equal(1L, Count(host, "SELECT COUNT(*) FROM SDInvoice"))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub BDImportReportsEachBadRowAndWritesTheGoodOne()
        Using host As TestHost = NewHost()
            ' BD rows carry no Yksus column, and amounts use decimal commas, so 10,5 is read as
            ' 10.5.
            Dim file As String = host.WriteFile("XM01.txt",
                "DokNr;VormKuup;Artikkel;Summa",
                "B-1;15.01.2024;ART1;10,5",
                "B-2;;ART1;10,5",
                ";15.01.2024;ART1;10,5",
                "B-4;15.01.2024;;10,5",
                "B-5;15.01.2024;ART1;0",
                "B-6;15.01.2024;ART1",
                "B-1;15.01.2024;ART2;7")
            host.Execute("CREATE TRIGGER RejectRow BEFORE INSERT ON BDBookingORow WHEN NEW.Amount = 7 BEGIN SELECT RAISE(ABORT, 'rejected'); END")
            host.Run("BDImport", file)
            ' BD checks the amount alone, so row 6's 0 is an empty amount; row 7 has three fields
            ' against four.
            For Each expected As String In {"Row:2 OK!", "Row:3 Document date is missing or represented in wrong format!",
                                            "Row:4 Document number is empty!", "Row:5 Article code is empty!",
                                            "Row:6 Amount is empty!", "Row:7 Invalid fields count!",
                                            "Row:8 Error on inserting record!"}
                Assert.Contains(expected, host.Shown)
            Next
            Assert.Contains("Row:7 Invalid", IO.File.ReadAllText(host.FilePath("XM01.err")))
            ' B-1 is kept with row 2's 10.5 alone, since its row 8 was rejected.
            Assert.Equal("B-1", host.Scalar("SELECT group_concat(SourceDocNo) FROM BDBookingO"))
            Assert.Equal(10.5, host.Scalar("SELECT SUM(Amount) FROM BDBookingORow"))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub BDImportAsksAfterTheFirstPassAndWritesOnlyWhenAccepted()
        Using host As TestHost = NewHost()
            ' BDImport also accepts O; account 9999 is unknown, and row 3 has no account.
            Dim file As String = host.WriteFile("XO01.txt",
                "DokNr;VormKuup;Konto;Artikkel;Summa",
                "B-1;15.01.2024;9999;ART1;10",
                "B-2;15.01.2024;;ART1;5")
            host.Run("BDImport", file, "n" & vbLf)
            Assert.Contains("Ignore errors and continue import?", host.Output)
            Assert.Equal(0L, Count(host, "SELECT COUNT(*) FROM BDBookingO"))
            Assert.False(IO.File.Exists(file & ".old"))
            Assert.Contains("Missing BRAccount: 9999", IO.File.ReadAllText(host.FilePath("XO01.err")))

            ' Once accepted, only B-2's 5 is written.
            host.Run("BDImport", file, "y" & vbLf)
            Assert.Contains("Row:2 Missing BRAccount: 9999", host.Shown)
            Assert.Contains("Row:3 OK!", host.Shown)
            Assert.Equal(5.0, host.Scalar("SELECT SUM(Amount) FROM BDBookingORow"))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    ''' <summary>The host may keep one importer for several files: a failed OleDb file leaves no trace on the next text file.</summary>
    <Theory>
    <InlineData("BDImport", "XM06.dbf")>
    <InlineData("PDImport", "XM05.accdb")>
    Public Sub ATextFileAfterAnOleDbFileOnTheSameImporter(Importer As String, Name As String)
        Using host As TestHost = NewHost()
            ' One importer object serves both runs, as the host may keep it.
            Dim plugin As ISAFImportExportNET = CType(New DefaultPlugin, ISAFPluginNET).CreatePlugin(Importer, SAFLanguageEnum.SAFEnglish)
            plugin.Callback = New Example.ConsoleCallback
            ' The first run fails on opening the empty OleDb file.
            host.Run(Importer, host.WriteFile(Name, ""), Plugin:=plugin)
            ' The header suits both importers, and the empty last line is passed over.
            Dim file As String = host.WriteFile("XM01.txt", "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa", "C001;B-1;15.01.2024;ART1;1;10", "")
            host.Run(Importer, file, "y" & vbLf, Plugin:=plugin)
            Assert.Contains("Row:2 OK!", host.Shown)
            ' Each file gets its own log, and the second one holds its OK line.
            Assert.Contains("Row:2 OK!", IO.File.ReadAllText(host.FilePath("XM01.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub PD52AndBDImportStopOnTheirOwnSetupChecks()
        Using host As TestHost = NewHost()
            ' One valid row at PD52's columns, reused for both PD52 runs.
            Dim pd52 As String = Pd52Row("C001", "15.01.24", "15.01.24", "D1", "10.00", "ART1", "1")
            ' PD52Import has no message of its own for the letter. (A file of one row needs its CRLF.)
            AssertStopped(host, "PD52Import", host.WriteFile("AZ000001.txt", pd52, ""), "Error on opening import file!")
            host.Execute("DELETE FROM UserOption WHERE Section = 'PDInvoice' AND Name = 'GRDocSeries'")
            ' J leads PD52Import to purchase invoices, whose deleted series stops it.
            AssertStopped(host, "PD52Import", host.WriteFile("AJ000001.txt", pd52, ""), "PDInvoice - Err_DocSeriesMissing")

            Dim header As String = "DokNr;VormKuup;Artikkel;Summa", row As String = "B-1;15.01.2024;ART1;10"
            ' J is a purchase invoice letter for PDImport, not a booking direction.
            AssertStopped(host, "BDImport", host.WriteFile("XJ01.txt", header, row), "Second symbol in filename should be 'M' or 'O'")
            host.Execute("DELETE FROM UserOption WHERE Section = 'BDBookingO' AND Name = 'GRDocType'")
            ' O passes the letter check, and the missing booking type stops the run.
            AssertStopped(host, "BDImport", host.WriteFile("XO01.txt", header, row), "BDBookingO - Err_DocTypeMissing")
            ' None of the four stopped runs wrote a document.
            Assert.Equal(0L, Count(host, "SELECT COUNT(*) FROM GDocument"))
        End Using
    End Sub
End Class
