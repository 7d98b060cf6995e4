Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Each test builds its own database and company options in the constructor, and xUnit creates a
''' new instance of the class for every test, so no saved rows carry over between tests.
''' </summary>
Public Class EkstenzijaTests

    Private ReadOnly connString As String

    Public Sub New()
        connString = NovaBaza()
        NovaTvrtka()
        ' This company-wide value is what an extension falls back to when its own
        ' HRObracunPDVPoNaplati is empty, as the empty-values test and the DataRow test expect.
        kOpcijeTvrtka.HRObracunPDVPoNaplati = "Tvrtka po naplati"
    End Sub

    ''' <summary>
    ''' Sets every field of the type 1 extension for the given document id, saves it and fails the
    ''' test unless Spremi reports success; callers may change the returned object and save it
    ''' again.
    ''' </summary>
    Private Function Spremljena(id As Integer) As ERacunEkstenzija
        Dim ekstenzija As New ERacunEkstenzija(connString, 1, id)
        ekstenzija.ReferencaNarudzbenica = "NAR" : ekstenzija.ReferencaOtpremnica = "OTP" : ekstenzija.ReferencaPonuda = "PON"
        ekstenzija.ReferencaUgovor = "UG" : ekstenzija.ReferencaPrimka = "PRI" : ekstenzija.ReferencaKupac = "KUP"
        ekstenzija.ReferencaProjekt = "PRJ" : ekstenzija.SifraFina = "123" : ekstenzija.DeliveryID = "DL"
        ekstenzija.DeliveryCity = "Split" : ekstenzija.DeliveryAdress = "Riva 1" : ekstenzija.ProfileID = "P9"
        ekstenzija.InvoiceTypeCode = 381 : ekstenzija.HRObracunPDVPoNaplati = "Po naplati"
        ekstenzija.Datum = New Date(2026, 11, 30) : ekstenzija.DatumImaValue = True
        Assert.True(ekstenzija.Spremi())
        Return ekstenzija
    End Function

    <Fact>
    Public Sub Spremi_PopuniVracaSveVrijednostiUJednomRetku()
        Spremljena(30)
        ' Saving the same document twice must update its one row, since the count check below
        ' expects exactly one row for IDDokument 30.
        Spremljena(30)

        Dim m As ERacunEkstenzijaModel = New ERacunEkstenzija(connString, 1, 30).Model
        Assert.Equal({"NAR", "OTP", "PON", "UG", "PRI", "KUP", "PRJ", "123", "DL", "Split", "Riva 1", "P9", "Po naplati"},
                     {m.ReferencaNarudzbenica, m.ReferencaOtpremnica, m.ReferencaPonuda, m.ReferencaUgovor, m.ReferencaPrimka,
                      m.ReferencaKupac, m.ReferencaProjekt, m.SifraFina, m.DeliveryID, m.DeliveryCity, m.DeliveryAdress,
                      m.ProfileID, m.HRObracunPDVPoNaplati})
        Assert.Equal(381, m.InvoiceTypeCode)
        Assert.True(m.DatumImaValue)
        Assert.Equal(New Date(2026, 11, 30), m.Datum)
        ' This reads straight from the table, not through the model, to check what Spremi actually
        ' wrote.
        Assert.Equal("381", Upit(connString, "SELECT InvoiceTypeCode FROM ERacuniDodatno").Rows(0)(0).ToString())
        Assert.Equal(1, Upit(connString, "SELECT * FROM ERacuniDodatno WHERE IDDokument = 30").Rows.Count)
        ' The same document id under type 2 finds no saved row, so a lookup matches on id and type
        ' together.
        Assert.False(New ERacunEkstenzija(connString, 2, 30).DatumImaValue)
    End Sub

    <Fact>
    Public Sub Popuni_PrazneVrijednostiUzimajuZadane()
        Dim ekstenzija As ERacunEkstenzija = Spremljena(31)
        ' Emptying these fields makes the reread below fall back to defaults: P1 for the profile
        ' and the company option for the VAT-on-payment text.
        ekstenzija.ProfileID = "" : ekstenzija.HRObracunPDVPoNaplati = "" : ekstenzija.DatumImaValue = False
        Assert.True(ekstenzija.Spremi())

        Dim procitana As New ERacunEkstenzija(connString, 1, 31)
        Assert.Equal("P1", procitana.ProfileID)
        Assert.Equal("Tvrtka po naplati", procitana.HRObracunPDVPoNaplati)
        Assert.False(procitana.DatumImaValue)
        ' With DatumImaValue False the date is stored as NULL rather than as some default date.
        Assert.True(IsDBNull(Upit(connString, "SELECT RefDatum FROM ERacuniDodatno").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub PopuniDataRow_SpremiDataRow_RadeNaRetkuDokumenta()
        Dim slanje As New ERacuniSlanjeRacuna()
        Dim racun As DataRow = NoviRacun(slanje, 32)
        ' An InvoiceTypeCode that is not a number is read as 380, and an empty
        ' HRObracunPDVPoNaplati is read as the company value.
        racun("RefNarudzbenica") = "NAR-RED" : racun("ProfileID") = "P2" : racun("InvoiceTypeCode") = "x" : racun("RefDatum") = "2026-12-01"

        ' Given a row, the extension reads its values from that row; Spremi then writes both into
        ' the row and into the table, as the last assert rereads the value from the database.
        Dim ekstenzija As New ERacunEkstenzija(connString, 1, 32, racun)
        Assert.Equal("NAR-RED", ekstenzija.ReferencaNarudzbenica)
        Assert.Equal("P2", ekstenzija.ProfileID)
        Assert.Equal(380, ekstenzija.InvoiceTypeCode)
        Assert.Equal(New Date(2026, 12, 1), ekstenzija.Datum)
        Assert.Equal("Tvrtka po naplati", ekstenzija.HRObracunPDVPoNaplati)

        ekstenzija.ReferencaUgovor = "UG-RED" : ekstenzija.DatumImaValue = False
        Assert.True(ekstenzija.Spremi())
        Assert.Equal("UG-RED", racun("RefUgovor").ToString())
        Assert.Equal("380", racun("InvoiceTypeCode").ToString())
        Assert.True(IsDBNull(racun("RefDatum")))
        Assert.Equal("UG-RED", New ERacunEkstenzija(connString, 1, 32).ReferencaUgovor)
    End Sub

    <Fact>
    Public Sub Cisti_VracaZadaneVrijednosti()
        Dim ekstenzija As ERacunEkstenzija = Spremljena(33)
        ' Cisti sets the references back to empty and the profile, type code and date back to
        ' defaults, but leaves SifraFina as it was.
        ekstenzija.Cisti()
        Assert.All({ekstenzija.ReferencaNarudzbenica, ekstenzija.ReferencaKupac, ekstenzija.DeliveryAdress, ekstenzija.HRObracunPDVPoNaplati},
                   Sub(v) Assert.Equal("", v))
        Assert.Equal("P1", ekstenzija.ProfileID)
        Assert.Equal(380, ekstenzija.InvoiceTypeCode)
        Assert.False(ekstenzija.DatumImaValue)
        Assert.Equal("123", ekstenzija.SifraFina)
    End Sub

    <Fact>
    Public Sub PropertyChanged_PrenosiPromjenuModela()
        Dim ekstenzija As New ERacunEkstenzija(connString, 1, 34)
        Dim primljeno As New List(Of String)
        AddHandler ekstenzija.PropertyChanged, Sub(sender As Object, e As PropertyChangedEventArgs)
                                                   Assert.Same(ekstenzija, sender)
                                                   primljeno.Add(e.PropertyName)
                                               End Sub
        ' A change made on the Model raises the extension's own PropertyChanged exactly once, with
        ' the extension as sender.
        ekstenzija.Model.ReferencaUgovor = "UG"
        Assert.Equal({"ReferencaUgovor"}, primljeno)
    End Sub

    <Fact>
    Public Sub BazaBezTablice_PorukaUmjestoIznimke()
        ' This is a new file path, so opening it gives a database without the ERacuniDodatno
        ' table.
        Dim prazna As String = "Data Source=" & Path.Combine(Path.GetTempPath(), "prazna-" & Guid.NewGuid().ToString("N") & ".db")
        Dim ekstenzija As ERacunEkstenzija = Nothing
        ' Both loading and saving report the SQLite error through MsgBox instead of throwing, and
        ' Spremi then returns False.
        Assert.Contains("no such table: ERacuniDodatno", MsgBoxTekst(Sub() ekstenzija = New ERacunEkstenzija(prazna, 1, 35)))
        Dim spremljeno As Boolean = True
        Assert.Contains("Opis greške", MsgBoxTekst(Sub() spremljeno = ekstenzija.Spremi()))
        Assert.False(spremljeno)
    End Sub

    <Fact>
    Public Sub PopuniDodatno_PuniSamoIstiDokumentIVrstu()
        Spremljena(36)
        Dim drugaVrsta As New ERacunEkstenzija(connString, 2, 37)
        drugaVrsta.ReferencaNarudzbenica = "NAR-V2"
        Assert.True(drugaVrsta.Spremi())
        Dim slanje As New ERacuniSlanjeRacuna()
        Dim racun36 As DataRow = NoviRacun(slanje, 36)
        Dim racun37 As DataRow = NoviRacun(slanje, 37)

        ' This fills header rows for document type 1 only: 36 gets its saved values, while 37,
        ' saved under type 2, keeps DBNull.
        slanje.PopuniDodatno(1)

        Assert.Equal("NAR", racun36("RefNarudzbenica").ToString())
        Assert.Equal("P9", racun36("ProfileID").ToString())
        Assert.True(IsDBNull(racun37("RefNarudzbenica")))
    End Sub

End Class
