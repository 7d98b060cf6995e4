Imports System.Data.SQLite
Imports System.IO
Imports ERacunConnector.Models

' The caller's part, once: database, company options, master data, one invoice with two lines,
' an order reference, the XML file, and the send through ePoslovanje (the stand-in in stubs/).
Module Program
    ''' <summary>
    ''' Runs each step once, in order; exits with code 1 when the export fails or the send returns
    ''' Nothing, otherwise prints the XML path, the ElectronicId, POSLANO and the stored ERacuni
    ''' row.
    ''' </summary>
    Sub Main(args As String())
        ' The first argument names the working folder, else the current one; GetFullPath makes it
        ' absolute, so the printed invoice path is absolute too.
        Dim mapa As String = Path.GetFullPath(If(args.Length > 0, args(0), "."))
        ' CreateDirectory does nothing when the folder already exists, so a second run reuses the
        ' same eracuni.db.
        Directory.CreateDirectory(mapa)

        ' 1. The database from ERacuni.sql, and the company.
        Dim connString As String = "Data Source=" & Path.Combine(mapa, "eracuni.db")
        Using conn As New SQLiteConnection(connString)
            conn.Open()
            ' The script is read from the program's own folder, not the working one, and runs as
            ' one command text before the connection closes.
            Using cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ERacuni.sql")), conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Exporter receives kOpcijeLokalno later, so this must be set first and must name the
        ' database the script just filled.
        kOpcijeLokalno = New Tipovi.OpcijeLokalno With {.ConnectionString = connString}
        kOpcijeTvrtka = New Tipovi.OpcijeTvrtka With {
            .OIB = "12345678903", .NazivTvrtke = "Prodavatelj d.o.o.", .Adresa = "Ilica 12", .Sjediste = "Zagreb", .Posta = "10000",
            .Mail = "racuni@prodavatelj.hr", .OdgovornaOsoba = "Ana Anić", .IBAN = "HR12 1001 0051 8630 0016 0",
            .eRacuniCountryCode = "HR", .eRacuniTaxSchemeId = "VAT", .eRacuniInvoiceOpisPlacanja = "Plaćanje po računu",
            .eRacuniApiKey = "primjer-api-kljuc", .eSoftwareID = "eRacuniComm-Example"}

        ' 2. Master data, and one invoice in the batch tables.
        Dim glavna As New Baza.Glavna()
        ' Positional row: Naziv "kom", code "H87"; the lines later look it up by the Naziv "kom".
        glavna.TablaMjere.Rows.Add("kom", "H87")
        ' Positional row: ID 1, category S, rate 25, no reason; each line and the tax summary
        ' refer to this ID 1.
        glavna.TablaPorezi.Rows.Add(1, "S", 25D, "")
        Dim slanje As New ERacuniSlanjeRacuna(New ERacuni())
        Dim racun As DataRow = slanje.TablicaDokumenti.NewRow()
        ' IDDokument 1 ties this header to its lines, its tax row, the order reference and the
        ' Select filters below.
        racun("IDDokument") = 1 : racun("Vrsta") = "1" : racun("BROJ_RACUNA") = "1-1-1"
        racun("DATUM_RACUNA") = "2026-12-15" : racun("VRIJEME_RACUNA") = "10:30:00" : racun("DATUM_PLACANJA") = "2027-01-14"
        racun("VALUTA") = "EUR" : racun("MODEL") = "01" : racun("POZIV_NA_BROJ") = "1-2026"
        racun("NAZIV_SENDER") = "Prodavatelj d.o.o." : racun("OIB_SENDER") = "12345678903"
        racun("NAZIV_PRIMATELJ") = "Kupac d.o.o." : racun("OIB_PRIMATELJ") = "69123456782" : racun("MAIL_PRIMATELJ") = "kupac@kupac.hr"
        racun("ADRESA_PRIMATELJ") = "Savska cesta 41" : racun("SJEDISTE_PRIMATELJ") = "Split" : racun("POSTA_PRIMATELJ") = "21000"
        racun("OperaterNaziv") = "Iva Ivić" : racun("OperaterOIB") = "98765432106"
        ' Totals agree with the lines: 2 × 50 + 1 × 50 = 150 net, 25% of that is 37.5, and 150 +
        ' 37.5 = 187.5.
        racun("IZNOS_BEZ_POREZA") = 150D : racun("IZNOS_POREZA") = 37.5D : racun("IZNOS_UKUPNO") = 187.5D
        slanje.TablicaDokumenti.Rows.Add(racun)
        For Each stavka In {New With {.RBR = 1, .Naziv = "Usluga", .Kolicina = 2D}, New With {.RBR = 2, .Naziv = "Roba", .Kolicina = 1D}}
            Dim artikl As DataRow = slanje.TablicaArtikli.NewRow()
            artikl("IDDokument") = 1 : artikl("TBP") = 1 : artikl("RBR") = stavka.RBR : artikl("Naziv") = stavka.Naziv
            artikl("Cijena") = 50D : artikl("InvoicedQuantity") = stavka.Kolicina : artikl("KPD2025") = "62.01.11"
            ' Net is quantity × price and tax is 25% of it: the first line gives 100 and 25, the
            ' second 50 and 12.5.
            artikl("LineExtensionAmount") = stavka.Kolicina * 50D : artikl("TaxableAmount") = stavka.Kolicina * 50D
            artikl("TaxAmount") = stavka.Kolicina * 12.5D
            EDokumentPopuniMjeru(artikl, "kom", glavna)
            EDokumentPopuniPorez(artikl, 1, glavna)
            slanje.TablicaArtikli.Rows.Add(artikl)
        Next
        ' Tax summary for document 1 and tax 1: 37.5 on a base of 150 at 25%. The values are
        ' positional, so they follow the table's column order.
        slanje.TablicaPorezi.Rows.Add(1, 1, 37.5D, 150D, 25D, "S", "HR:PDV25", "VAT", "Standard rated", "")

        ' 3. An order reference, stored and copied into the header.
        Dim ekstenzija As New ERacunEkstenzija(connString, 1, 1)
        ekstenzija.ReferencaNarudzbenica = "NAR-2026-7"
        ekstenzija.Spremi()
        ' Runs after Spremi, so the stored order reference reaches the header before the export
        ' reads it.
        slanje.PopuniDodatno(1)

        ' 4. The XML file, and the payload.
        Dim exporter As New Exporter(1, kOpcijeLokalno)
        ' Only document 1's lines, sorted by RBR so the export keeps their numbered order.
        Dim artikli() As DataRow = slanje.TablicaArtikli.Select("IDDokument = 1", "RBR")
        Dim porezi() As DataRow = slanje.TablicaPorezi.Select("IDDokument = 1")
        Dim xmlDatoteka As String = Path.Combine(mapa, "invoice.xml")
        ' On False, the exporter's ErrorMessage is printed and the run stops before anything is
        ' sent.
        If Not exporter.ExportERacun(racun, artikli, porezi, xmlDatoteka, String.Empty, 1) Then
            Console.WriteLine(exporter.ErrorMessage)
            Environment.Exit(1)
        End If
        ' The payload is built as a string from the same three inputs rather than read back from
        ' the file.
        Dim payload As String = exporter.ExportERacunXML(racun, artikli, porezi, 1)
        Console.WriteLine("Invoice written to " & xmlDatoteka)

        ' 5. The send, and what it recorded.
        Dim odgovor As SendInvoiceResult = slanje.SaljiXMLInvoiceAsync(racun, payload, ProviderType.ePoslovanje, 1).Result
        ' .Result waits for the send synchronously; a Nothing result ends the run with exit code
        ' 1.
        If odgovor Is Nothing Then Environment.Exit(1)
        Console.WriteLine("ElectronicId: " & odgovor.ElectronicId)
        Console.WriteLine("POSLANO: " & racun("POSLANO").ToString())
        Using conn As New SQLiteConnection(connString)
            conn.Open()
            ' Finds the recorded send by the ElectronicId just returned, passed as a parameter.
            Using cmd As New SQLiteCommand("SELECT ID, IDDokument, BrojDokumenta, OIBPrimatelj, ElectronicID, StatusDokumenta, eProvider, Iznos, Valuta FROM ERacuni WHERE ElectronicID = @ElectronicID", conn)
                cmd.Parameters.AddWithValue("@ElectronicID", odgovor.ElectronicId)
                Using dr As SQLiteDataReader = cmd.ExecuteReader()
                    dr.Read()
                    ' Prints every column of the row as name=value pairs joined by commas.
                    Console.WriteLine("ERacuni: " & String.Join(", ", Enumerable.Range(0, dr.FieldCount).Select(Function(i) dr.GetName(i) & "=" & dr(i).ToString())))
                End Using
            End Using
        End Using
    End Sub
End Module
