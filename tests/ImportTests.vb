Imports System.IO
Imports Xunit

''' <summary>
''' End-to-end runs of each importer against a TestHost: a test seeds the rows the importer needs,
''' writes an input file, runs the importer with answer text, and then checks the written tables,
''' the row lines shown, the .err log named after the input file and the renamed input.
''' </summary>
Public Class ImportTests

    <Fact>
    Public Sub PDImportWritesSalesInvoicesFromTxt()
        Using host As New TestHost
            ' Seeds the one currency with IsBase set, the row the base-currency look-up selects;
            ' the BDImport test below seeds none and still writes.
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            ' The first line names the columns, so in the messages the header is row 1 and the
            ' data rows are rows 2 to 4.
            Dim file As String = host.WriteFile("XM01.txt",
                "Yksus;Yksusnimi;DokNr;VormKuup;Artikkel;ArtNimi;Kogus;Summa",
                "C001;Client One;INV-1;15.01.2024;ART1;Widget;2;10.50",
                "C001;Client One;INV-1;15.01.2024;ART2;Gadget;1;5.25",
                "C002;Client Two;INV-2;16.01.2024;ART1;Widget;3;15.75")
            ' The y line answers yes if the importer asks whether to continue after its first
            ' pass.
            host.Run("PDImport", file, "y" & vbLf)
            ' INV-1's two rows make one invoice and INV-2 another; SQLite returns COUNT as a
            ' 64-bit integer, hence 2L.
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            ' 10.50 + 5.25 + 15.75 = 31.5, read with the decimal point and summed as a double.
            Assert.Equal(31.5, host.Scalar("SELECT SUM(Amount) FROM SDInvoiceRow"))
            Assert.Contains("Row:4 OK!", host.Shown)
            ' No GRCompany rows are seeded, so the customers are created and each addition is
            ' logged; the check here is for C002.
            Assert.Contains("Added GRCompany: C002", IO.File.ReadAllText(host.FilePath("XM01.err")))
            ' After the run the input file exists under its name with .old appended.
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportWritesPurchaseInvoicesFromCsv()
        Using host As New TestHost
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            ' P-1 is paid by P001: the invoice's partner is the payer, its rows keep the supplier S001.
            Dim file As String = host.WriteFile("XO01.csv",
                "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa;Partner",
                "S001;P-1;15.01.2024;ART1;2;10.50;P001",
                "S001;P-1;15.01.2024;ART2;1;5.25;P001",
                "S002;P-2;16.01.2024;ART1;3;15.75;")
            host.Run("PDImport", file, "y" & vbLf)
            ' The second filename letter O sends the rows to purchase invoices and none to sales
            ' invoices.
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM PDInvoice"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(31.5, host.Scalar("SELECT SUM(Amount) FROM PDInvoiceRow"))
            ' The join also requires the invoice's own company to equal the row's, so both P-1
            ' rows match only if Partner went to IDPartner alone.
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM PDInvoiceRow R JOIN PDInvoice I ON I.ID = R.IDPDInvoice JOIN GRCompany C ON C.ID = R.IDGRCompany JOIN GRCompany P ON P.ID = I.IDPartner WHERE C.Code = 'S001' AND P.Code = 'P001' AND I.IDGRCompany = C.ID"))
            Assert.Contains("Row:4 OK!", host.Shown)
            Assert.Contains("Added GRCompany: S002", IO.File.ReadAllText(host.FilePath("XO01.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportWritesBookingOrderBesideSalesInvoice()
        Using host As New TestHost
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            ' Accounts are seeded because a missing account is reported as a row error, while the
            ' departments D1 to D3 are created and logged.
            host.Execute("INSERT INTO BRAccount (Code) VALUES ('1210'), ('3000'), ('4000')")
            ' This user option turns on a booking order beside each sales invoice.
            host.Execute("INSERT INTO UserOption (IDSAFUser, Section, Name, Value) VALUES (1, 'Import', 'SDInvoice.CreateBDBookingO', 'True')")
            Dim file As String = host.WriteFile("XM02.txt",
                "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa;RealKonto;RealKoht;ReatKonto;ReatKoht;ArtKonto;ArtKoht;Vksumma",
                "C001;INV-1;15.01.2024;ART1;2;10.50;1210;D1;3000;D2;4000;D3;8.00",
                "C001;INV-1;15.01.2024;ART2;1;5.25;1210;D1;3000;D2;4000;D3;4.00")
            host.Run("PDImport", file, "y" & vbLf)
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM BDBookingO"))
            ' Booking rows carry Vksumma, 8.00 + 4.00 = 12.0, not the invoice amounts.
            Assert.Equal(12.0, host.Scalar("SELECT SUM(Amount) FROM BDBookingORow"))
            ' The booking rows debit RealKonto/RealKoht and credit ArtKonto/ArtKoht; the invoice rows take ReatKonto/ReatKoht.
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM BDBookingORow R JOIN BRAccount D ON D.ID = R.IDD_Account JOIN BRAccount C ON C.ID = R.IDC_Account JOIN GRDepartment DD ON DD.ID = R.IDD_GRDepartment JOIN GRDepartment CD ON CD.ID = R.IDC_GRDepartment WHERE D.Code = '1210' AND C.Code = '4000' AND DD.Code = 'D1' AND CD.Code = 'D3'"))
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SDInvoiceRow R JOIN BRAccount A ON A.ID = R.IDBRAccount JOIN GRDepartment D ON D.ID = R.IDGRDepartment WHERE A.Code = '3000' AND D.Code = 'D2'"))
            ' One GDocRel row links the invoice as the previous document to the booking order as
            ' the next.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM GDocRel R JOIN SDInvoice S ON S.ID = R.IDPrevDoc JOIN BDBookingO B ON B.ID = R.IDNextDoc WHERE R.PrevDocName = 'SDInvoice' AND R.NextDocName = 'BDBookingO'"))
            ' There are two data rows after the header, so Row:3 is the last.
            Assert.Contains("Row:3 OK!", host.Shown)
            Assert.Contains("Added GRDepartment: D1", IO.File.ReadAllText(host.FilePath("XM02.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    ''' <summary>A PD52Import row: each value put at its fixed 1-based column.</summary>
    Private Shared Function Row52(ParamArray ColumnsAndValues() As Object) As String
        ' Starts from 170 blanks, enough for the last field at column 153; a value that reaches
        ' past column 170 makes Remove throw.
        Dim row As New Text.StringBuilder(New String(" "c, 170))
        ' Arguments come in pairs, column then value; an odd count fails on ColumnsAndValues(i +
        ' 1).
        For i As Integer = 0 To ColumnsAndValues.Length - 1 Step 2
            Dim value As String = CStr(ColumnsAndValues(i + 1))
            ' Removes as many blanks as the value is long and inserts the value at the 0-based
            ' index, so the width stays 170: the pair 153, "2" puts 2 at index 152, and a later
            ' overlapping pair overwrites an earlier one.
            row.Remove(CInt(ColumnsAndValues(i)) - 1, value.Length).Insert(CInt(ColumnsAndValues(i)) - 1, value)
        Next
        ' Trailing blanks are trimmed, so each row ends at its quantity.
        Return row.ToString().TrimEnd()
    End Function

    <Fact>
    Public Sub PD52ImportWritesInvoicesFromFixedWidthTxt()
        Using host As New TestHost
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            host.Execute("INSERT INTO BRAccount (Code) VALUES ('4000')")
            ' Partner 1, deal date 5, document date 21, number 46, amount 99, article 110, row account 116, row department 120, quantity 153.
            Dim file As String = host.WriteFile("XM000001.txt",
                Row52(1, "C001", 5, "15.01.24", 21, "15.01.24", 46, "INV1", 99, "10.50", 110, "ART1", 116, "4000", 120, "D1", 153, "2"),
                Row52(1, "C001", 5, "15.01.24", 21, "15.01.24", 46, "INV1", 99, "5.25", 110, "ART2", 116, "4000", 120, "D1", 153, "1"),
                Row52(1, "C002", 5, "16.01.24", 21, "16.01.24", 46, "INV2", 99, "15.75", 110, "ART1", 116, "4000", 120, "D1", 153, "3"))
            host.Run("PD52Import", file, "y" & vbLf)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(31.5, host.Scalar("SELECT SUM(Amount) FROM SDInvoiceRow"))
            ' The quantities give 2 + 1 + 3 = 6.
            Assert.Equal(6.0, host.Scalar("SELECT SUM(Quantity) FROM SDInvoiceRow"))
            ' All three rows take account 4000 and department D1, and each row's name is its
            ' article code.
            Assert.Equal(3L, host.Scalar("SELECT COUNT(*) FROM SDInvoiceRow R JOIN BRAccount A ON A.ID = R.IDBRAccount JOIN GRDepartment D ON D.ID = R.IDGRDepartment JOIN GRArticle G ON G.ID = R.IDGRArticle WHERE A.Code = '4000' AND D.Code = 'D1' AND R.Name = G.Code"))
            ' The two-digit year in 16.01.24 is stored as 2024-01-16, and the number at column 46
            ' becomes SourceDocNo.
            Assert.Equal("INV2", host.Scalar("SELECT I.SourceDocNo FROM SDInvoice I JOIN GRCompany C ON C.ID = I.IDGRCompany WHERE C.Code = 'C002' AND I.DocDate = '2024-01-16'"))
            ' The file has no header, so its three rows are Row:1 to Row:3.
            Assert.Contains("Row:3 OK!", host.Shown)
            Assert.Contains("Added GRCompany: C002", IO.File.ReadAllText(host.FilePath("XM000001.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub BDImportWritesBookingOrdersFromTxt()
        Using host As New TestHost
            ' No currency is seeded; only the accounts are needed for booking orders.
            host.Execute("INSERT INTO BRAccount (Code) VALUES ('1210'), ('4000')")
            ' BDImport reads Summa as it stands (no "." to ","): the Estonian host's file has decimal commas.
            Dim file As String = host.WriteFile("XM03.txt",
                "Yksus;DokNr;VormKuup;Konto;Artikkel;ArtKonto;ArtKoht;Summa;Vali;Kuupaev",
                "D1;B-1;15.01.2024;1210;ART1;4000;D2;10,50;First;",
                "D1;B-1;15.01.2024;1210;ART2;4000;D2;5,25;First;",
                "D1;B-2;16.01.2024;1210;ART1;4000;D2;15,75;Second;14.01.2024")
            host.Run("BDImport", file, "y" & vbLf)
            ' B-1 and B-2 give two orders, and 10,50 + 5,25 + 15,75 = 31.5.
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM BDBookingO"))
            Assert.Equal(31.5, host.Scalar("SELECT SUM(Amount) FROM BDBookingORow"))
            ' Type M: Konto and Yksus on the debit side, ArtKonto and ArtKoht on the credit side.
            Assert.Equal(3L, host.Scalar("SELECT COUNT(*) FROM BDBookingORow R JOIN BRAccount D ON D.ID = R.IDD_Account JOIN BRAccount C ON C.ID = R.IDC_Account JOIN GRDepartment DD ON DD.ID = R.IDD_GRDepartment JOIN GRDepartment CD ON CD.ID = R.IDC_GRDepartment WHERE D.Code = '1210' AND C.Code = '4000' AND DD.Code = 'D1' AND CD.Code = 'D2'"))
            ' Vali becomes the explanation and Kuupaev the deal date, while VormKuup stays the
            ' document date; only B-2 has a Kuupaev.
            Assert.Equal("Second", host.Scalar("SELECT Explanation FROM BDBookingO WHERE SourceDocNo = 'B-2' AND DocDate = '2024-01-16' AND DealDate = '2024-01-14'"))
            Assert.Contains("Row:4 OK!", host.Shown)
            ' Articles and departments are created since only accounts were seeded; the log is
            ' checked for ART2.
            Assert.Contains("Added GRArticle: ART2", IO.File.ReadAllText(host.FilePath("XM03.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    ''' <summary>The OleDb routes end in the code's own open-file error here, as Mono has no OleDb.</summary>
    <Theory>
    <InlineData("PDImport", "XM04.dbf", "XM04.err")>
    <InlineData("PDImport", "XM05.accdb", "XM05.err")>
    <InlineData("BDImport", "XM06.dbf", "XM06.err")>
    <InlineData("Desif52", "K0124.dbf", "K0124.err")>
    Public Sub OleDbRoutesEndInOpenFileError(Importer As String, Name As String, ErrName As String)
        Using host As New TestHost
            ' An empty file with an OleDb extension, so opening it fails.
            Dim file As String = host.WriteFile(Name, "")
            ' No answer text is given, because the run stops at opening.
            host.Run(Importer, file)
            Dim log As String = IO.File.ReadAllText(host.FilePath(ErrName))
            ' The log begins with its errors heading.
            Assert.StartsWith("****** Errors ", log)
            Assert.Contains("Error on opening import file!", log)
            Assert.Contains("Error on opening import file!", host.Output)
            ' Shown stays Nothing because no row list was produced.
            Assert.Null(host.Shown)
            ' The file keeps its own name, with no .old renaming after the failure.
            Assert.True(IO.File.Exists(file))
        End Using
    End Sub
End Class
