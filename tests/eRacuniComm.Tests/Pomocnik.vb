Imports System.Data.SQLite
Imports System.IO

' The tests share Module1's globals (kOpcijeTvrtka, kOpcijeLokalno, kGlavna), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests set up as the ERP would: a temporary database made from ERacuni.sql, a company's
''' options and one complete invoice in ERacuniSlanjeRacuna's own tables.
''' </summary>
Friend Module Pomocnik
    ''' <summary>
    ''' These are the UBL and Croatian-extension namespaces the asserts use to find elements in
    ''' exported XML.
    ''' </summary>
    Friend ReadOnly Cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    Friend ReadOnly Cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    Friend ReadOnly Ext As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2"
    Friend ReadOnly HrExt As XNamespace = "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1"
    Friend ReadOnly Inv As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"

    ''' <summary>
    ''' OIBTvrtke passes CheckOIB, and these two serve as the seller's and buyer's OIB in every
    ''' invoice built here.
    ''' </summary>
    Friend Const OIBTvrtke As String = "12345678903"
    Friend Const OIBKupca As String = "69123456782"

    ''' <summary>A new database file made from ERacuni.sql; kOpcijeLokalno points at it.</summary>
    Friend Function NovaBaza() As String
        ' Each call uses a unique file name, so every test class instance gets an empty database
        ' of its own.
        Dim connString As String = "Data Source=" & Path.Combine(Path.GetTempPath(), "eracuni-test-" & Guid.NewGuid().ToString("N") & ".db")
        Using conn As New SQLiteConnection(connString)
            conn.Open()
            ' The whole ERacuni.sql script runs as one command, and SQLite executes it statement
            ' by statement.
            Using cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ERacuni.sql")), conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Tests that build Exporter(1, kOpcijeLokalno) or use its ConnectionString then work
        ' against this new file.
        kOpcijeLokalno = New Tipovi.OpcijeLokalno With {.ConnectionString = connString}
        Return connString
    End Function

    ''' <summary>
    ''' Runs a query on its own connection and loads every row into a DataTable, closing the
    ''' connection before it returns.
    ''' </summary>
    Friend Function Upit(connString As String, sql As String) As DataTable
        Dim tablica As New DataTable()
        Using conn As New SQLiteConnection(connString)
            conn.Open()
            Using cmd As New SQLiteCommand(sql, conn), dr = cmd.ExecuteReader()
                tablica.Load(dr)
            End Using
        End Using
        Return tablica
    End Function

    Friend Function NovaTvrtka() As Tipovi.OpcijeTvrtka
        ' Replaces the global company options wholesale, so any option a previous test set, such
        ' as FakturaCijenaDecimala or eRacuniPDF, is back to its default.
        kOpcijeTvrtka = New Tipovi.OpcijeTvrtka With {
            .OIB = OIBTvrtke, .NazivTvrtke = "Prodavatelj d.o.o.", .Adresa = "Ilica 12", .Sjediste = "Zagreb",
            .Posta = "10000", .Mail = "racuni@prodavatelj.hr", .OdgovornaOsoba = "Ana Anić", .IBAN = "HR12 1001 0051 8630 0016 0",
            .eRacuniCountryCode = "HR", .eRacuniTaxSchemeId = "VAT", .eRacuniInvoiceOpisPlacanja = "Plaćanje po računu",
            .eRacuniApiKey = "api-key", .eSoftwareID = "Software-1", .eRacuniUser = "korisnik", .eRacuniPass = "lozinka"}
        Return kOpcijeTvrtka
    End Function

    ''' <summary>
    ''' Header id: two lines, 2 x 50 at 25% (tax row TBP 1) and 1 x 50 at 13% (TBP 2), in EUR.
    ''' </summary>
    Friend Function NoviRacun(slanje As ERacuniSlanjeRacuna, id As Integer) As DataRow
        ' The header is added to TablicaDokumenti before its lines, and its totals match them: 2 x
        ' 50 = 100 at 25% gives 25, 1 x 50 at 13% gives 6.5, so 150 + 31.5 = 181.5.
        Dim racun As DataRow = slanje.TablicaDokumenti.NewRow()
        racun("IDDokument") = id
        racun("Vrsta") = "1"
        racun("NAZIV_SENDER") = "Prodavatelj d.o.o." : racun("OIB_SENDER") = OIBTvrtke : racun("MAIL_SENDER") = "racuni@prodavatelj.hr"
        racun("NAZIV_PRIMATELJ") = "Kupac d.o.o." : racun("OIB_PRIMATELJ") = OIBKupca : racun("MAIL_PRIMATELJ") = "kupac@kupac.hr"
        racun("ADRESA_PRIMATELJ") = "Savska cesta 41" : racun("SJEDISTE_PRIMATELJ") = "Split" : racun("POSTA_PRIMATELJ") = "21000"
        ' The invoice number and the reference number both embed the id, so id 7 gives 7-1-1 and
        ' 7-2026.
        racun("BROJ_RACUNA") = id & "-1-1"
        racun("DATUM_RACUNA") = "2026-12-15" : racun("VRIJEME_RACUNA") = "10:30:00"
        racun("DATUM_PLACANJA") = "2027-01-14" : racun("DATUM_OTPREME") = "2026-12-14"
        racun("VALUTA") = "EUR" : racun("MODEL") = "01" : racun("POZIV_NA_BROJ") = id & "-2026"
        racun("OperaterNaziv") = "Iva Ivić" : racun("OperaterOIB") = "98765432106"
        racun("IZNOS_BEZ_POREZA") = 150D : racun("IZNOS_POREZA") = 31.5D : racun("IZNOS_UKUPNO") = 181.5D
        racun("FULL_FILE_NAME") = "/tmp/racun-" & id & ".pdf"
        slanje.TablicaDokumenti.Rows.Add(racun)
        DodajStavku(slanje, id, 1, 1, "Usluga", 2D, 50D, 25D, "S", "HR:PDV25")
        DodajStavku(slanje, id, 2, 2, "Roba", 1D, 50D, 13D, "S", "HR:PDV13")
        DodajPorez(slanje, id, 1, 100D, 25D, "S", "HR:PDV25")
        DodajPorez(slanje, id, 2, 50D, 13D, "S", "HR:PDV13")
        Return racun
    End Function

    Friend Function DodajStavku(slanje As ERacuniSlanjeRacuna, id As Integer, rbr As Integer, tbp As Integer, naziv As String,
                                kolicina As Decimal, cijena As Decimal, stopa As Decimal, kategorija As String, nazivKategorije As String,
                                Optional razlog As String = "") As DataRow
        Dim iznos As Decimal = kolicina * cijena
        ' Amount and base are kolicina x cijena, and tax is that times stopa / 100, e.g. 2 x 50 =
        ' 100 and 100 x 25 / 100 = 25; values go in by position, so their order must follow
        ' TablicaArtikli's columns.
        Return slanje.TablicaArtikli.Rows.Add(id, tbp, naziv, "", cijena, "H87", kolicina, iznos, iznos, iznos * stopa / 100D,
                                              Nothing, Nothing, stopa, kategorija, nazivKategorije, "VAT", "", razlog, "62.01.11", rbr)
    End Function

    Friend Function DodajPorez(slanje As ERacuniSlanjeRacuna, id As Integer, tbp As Integer, osnovica As Decimal, stopa As Decimal,
                               kategorija As String, nazivKategorije As String, Optional razlog As String = "") As DataRow
        ' The tax amount comes from base and rate, e.g. 50 x 13 / 100 = 6.5, and values go in by
        ' position as in DodajStavku.
        Return slanje.TablicaPorezi.Rows.Add(id, tbp, osnovica * stopa / 100D, osnovica, stopa, kategorija, nazivKategorije, "VAT", "", razlog)
    End Function

    Friend Function Stavke(slanje As ERacuniSlanjeRacuna, id As Integer) As DataRow()
        ' Lines are sorted by RBR so they reach the exporter in line-number order.
        Return slanje.TablicaArtikli.Select("IDDokument = " & id, "RBR")
    End Function

    Friend Function Porezi(slanje As ERacuniSlanjeRacuna, id As Integer) As DataRow()
        ' Tax rows are sorted by TBP, which gives the 25 then 13 order the subtotal asserts
        ' expect.
        Return slanje.TablicaPorezi.Select("IDDokument = " & id, "TBP")
    End Function

    ''' <summary>The payload of header racun, as the ERP makes it for sending.</summary>
    Friend Function Payload(slanje As ERacuniSlanjeRacuna, racun As DataRow, Optional exporter As Exporter = Nothing) As String
        ' Without an exporter a new one for document type 1 is made; passing one in lets the
        ' caller read its ErrorMessage or reuse it across exports.
        If exporter Is Nothing Then exporter = New Exporter(1, kOpcijeLokalno)
        Dim id As Integer = CInt(racun("IDDokument"))
        Return exporter.ExportERacunXML(racun, Stavke(slanje, id), Porezi(slanje, id), 1)
    End Function

    ''' <summary>Runs the action and gives back what MsgBox wrote to standard error.</summary>
    Friend Function MsgBoxTekst(akcija As Action) As String
        Dim staro As TextWriter = Console.Error
        Dim pisac As New StringWriter()
        ' Console.Error is swapped for a StringWriter and restored in Finally, even if the action
        ' throws, so MsgBox output is redirected only while the action runs.
        Console.SetError(pisac)
        Try
            akcija()
        Finally
            Console.SetError(staro)
        End Try
        Return pisac.ToString()
    End Function
End Module
