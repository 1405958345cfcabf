Imports System.IO
Imports Xunit

Public Class ImportTests

    <Fact>
    Public Sub PDImportWritesSalesInvoicesFromTxt()
        Using host As New TestHost
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            Dim file As String = host.WriteFile("XM01.txt",
                "Yksus;Yksusnimi;DokNr;VormKuup;Artikkel;ArtNimi;Kogus;Summa",
                "C001;Client One;INV-1;15.01.2024;ART1;Widget;2;10.50",
                "C001;Client One;INV-1;15.01.2024;ART2;Gadget;1;5.25",
                "C002;Client Two;INV-2;16.01.2024;ART1;Widget;3;15.75")
            host.Run("PDImport", file, "y" & vbLf)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(31.5, host.Scalar("SELECT SUM(Amount) FROM SDInvoiceRow"))
            Assert.Contains("Row:4 OK!", host.Shown)
            Assert.Contains("Added GRCompany: C002", IO.File.ReadAllText(host.FilePath("XM01.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportWritesPurchaseInvoicesFromCsv()
        Using host As New TestHost
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            Dim file As String = host.WriteFile("XO01.csv",
                "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa",
                "S001;P-1;15.01.2024;ART1;2;10.50",
                "S001;P-1;15.01.2024;ART2;1;5.25",
                "S002;P-2;16.01.2024;ART1;3;15.75")
            host.Run("PDImport", file, "y" & vbLf)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM PDInvoice"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(31.5, host.Scalar("SELECT SUM(Amount) FROM PDInvoiceRow"))
            Assert.Contains("Row:4 OK!", host.Shown)
            Assert.Contains("Added GRCompany: S002", IO.File.ReadAllText(host.FilePath("XO01.err")))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub

    <Fact>
    Public Sub PDImportWritesBookingOrderBesideSalesInvoice()
        Using host As New TestHost
            host.Execute("INSERT INTO GRCurrency (Code, IsBase) VALUES ('EUR', 1)")
            host.Execute("INSERT INTO BRAccount (Code) VALUES ('1210'), ('3000'), ('4000')")
            host.Execute("INSERT INTO UserOption (IDSAFUser, Section, Name, Value) VALUES (1, 'Import', 'SDInvoice.CreateBDBookingO', 'True')")
            Dim file As String = host.WriteFile("XM02.txt",
                "Yksus;DokNr;VormKuup;Artikkel;Kogus;Summa;RealKonto;RealKoht;ReatKonto;ReatKoht;ArtKonto;ArtKoht;Vksumma",
                "C001;INV-1;15.01.2024;ART1;2;10.50;1210;D1;3000;D2;4000;D3;8.00",
                "C001;INV-1;15.01.2024;ART2;1;5.25;1210;D1;3000;D2;4000;D3;4.00")
            host.Run("PDImport", file, "y" & vbLf)
            Console.Error.WriteLine(host.Output)
            Console.Error.WriteLine(host.Shown)
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM SDInvoice"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM BDBookingO"))
            Assert.Equal(12.0, host.Scalar("SELECT SUM(Amount) FROM BDBookingORow"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM GDocRel R JOIN SDInvoice S ON S.ID = R.IDPrevDoc JOIN BDBookingO B ON B.ID = R.IDNextDoc WHERE R.PrevDocName = 'SDInvoice' AND R.NextDocName = 'BDBookingO'"))
            Assert.True(IO.File.Exists(file & ".old"))
        End Using
    End Sub
End Class
