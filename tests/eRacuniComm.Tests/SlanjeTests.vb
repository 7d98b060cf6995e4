Imports System.IO
Imports ERacunConnector.Models

Public Class SlanjeTests

    ''' <summary>
    ''' Connection string returned by NovaBaza; Upit uses it to read the ERacuni table that a
    ''' successful send writes to.
    ''' </summary>
    Private ReadOnly connString As String
    Private ReadOnly eRacuni As New ERacuni()
    ''' <summary>
    ''' Built over the eRacuni instance above, which the tests then inspect through TablicaDokumenti
    ''' to see what the sender added.
    ''' </summary>
    Private ReadOnly slanje As ERacuniSlanjeRacuna

    ''' <summary>
    ''' xUnit creates a new instance for each test method, so this setup runs again before every
    ''' test.
    ''' </summary>
    Public Sub New()
        connString = NovaBaza()
        NovaTvrtka()
        ' The certificate path is set, and a small file is written there, before the sender is
        ' constructed.
        kOpcijeTvrtka.eUserCertifikatePath = Path.Combine(Path.GetTempPath(), "fina-test.p12")
        File.WriteAllBytes(kOpcijeTvrtka.eUserCertifikatePath, {1, 2, 3})
        slanje = New ERacuniSlanjeRacuna(eRacuni)
    End Sub

    ''' <summary>
    ''' When payloadXml is Nothing the XML is built by Payload, so tests can still pass altered or
    ''' empty XML. The call blocks on Result.
    ''' </summary>
    Private Function Posalji(racun As DataRow, provider As ProviderType, Optional payloadXml As String = Nothing) As SendInvoiceResult
        If payloadXml Is Nothing Then payloadXml = Payload(slanje, racun)
        Return slanje.SaljiXMLInvoiceAsync(racun, payloadXml, provider, 1).Result
    End Function

    <Theory>
    <InlineData(ProviderType.Fina)>
    <InlineData(ProviderType.ePoslovanje)>
    <InlineData(ProviderType.MojERacun)>
    Public Sub SaljiXMLInvoiceAsync_BiljeziPoslaniRacun(provider As ProviderType)
        Dim racun As DataRow = NoviRacun(slanje, 40)
        Dim odgovor As SendInvoiceResult = Posalji(racun, provider)

        Assert.NotEmpty(odgovor.ElectronicId)
        Dim zapis As DataRow = Upit(connString, "SELECT * FROM ERacuni").Rows.Cast(Of DataRow).Single()
        ' Values are converted with the invariant culture so the amount reads "181.5" and not
        ' "181,5" under a comma-decimal culture. The expected document number for invoice 40 is
        ' "40-1-1".
        Assert.Equal({"40", "1", OIBKupca, "40-1-1", "racun-40.pdf", odgovor.ElectronicId, odgovor.UnifiedStatusCode.ToString(), provider.ToString(), "181.5", "EUR"},
                     {"IDDokument", "VrstaDokumenta", "OIBPrimatelj", "BrojDokumenta", "FileName", "ElectronicID", "StatusDokumenta", "eProvider", "Iznos", "Valuta"}.
                     Select(Function(kolona) Convert.ToString(zapis(kolona), Globalization.CultureInfo.InvariantCulture)))
        Assert.Equal(New Date(2026, 12, 15, 10, 30, 0), CDate(zapis("DatumDokumenta")))
        Dim prikaz As DataRow = eRacuni.TablicaDokumenti.Rows.Cast(Of DataRow).Single()
        Assert.Equal(CLng(zapis("ID")), CLng(prikaz("ID")))
        Assert.Equal(OIBKupca, prikaz("KolonaOIB").ToString())
        Assert.Equal("Kupac d.o.o.", prikaz("KolonaNaziv").ToString())
        ' After a successful send, the invoice row is marked POSLANO = 1.
        Assert.Equal(1, CInt(racun("POSLANO")))
    End Sub

    <Fact>
    Public Sub SaljiXMLInvoiceAsync_PonovnoSlanjeZamjenjujeAKopijaDodaje()
        Dim racun As DataRow = NoviRacun(slanje, 41)
        Dim prvi As String = Posalji(racun, ProviderType.ePoslovanje).ElectronicId

        ' With StariElectronicID set to the earlier ID, a resend replaces the stored record. Only
        ' the newest ID remains in both the database and the table.
        racun("StariElectronicID") = prvi
        Dim drugi As String = Posalji(racun, ProviderType.ePoslovanje).ElectronicId
        Assert.Equal({drugi}, Upit(connString, "SELECT ElectronicID FROM ERacuni").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Assert.Equal({drugi}, eRacuni.TablicaDokumenti.Rows.Cast(Of DataRow).Select(Function(r) r("ElectronicID").ToString()))

        racun("StariElectronicID") = drugi
        ' With CopyIndicator = 1, the resend adds a second record instead of replacing the first.
        racun("CopyIndicator") = 1
        Dim kopija As String = Posalji(racun, ProviderType.ePoslovanje).ElectronicId
        Assert.Equal({drugi, kopija}, Upit(connString, "SELECT ElectronicID FROM ERacuni ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Assert.Equal(2, eRacuni.TablicaDokumenti.Rows.Count)
        ' ORDER BY ID DESC makes row 0 the newest record, which is the copy.
        Assert.Equal("1", Upit(connString, "SELECT CopyIndicator FROM ERacuni ORDER BY ID DESC").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub SaljiXMLInvoiceAsync_OdbijanjePrikazujeRazlogINistaNeBiljezi()
        Dim racun As DataRow = NoviRacun(slanje, 42)
        Dim payloadXml As String = Payload(slanje, racun)
        ' The keys are cleared after the payload is built, so only the request is affected. The
        ' expected refusal lists both missing values.
        kOpcijeTvrtka.eRacuniApiKey = ""
        kOpcijeTvrtka.eSoftwareID = ""
        ' odgovor starts non-null, so Assert.Null shows that the failed send returned Nothing.
        Dim odgovor As SendInvoiceResult = New SendInvoiceResult()

        Dim poruka As String = MsgBoxTekst(Sub() odgovor = Posalji(racun, ProviderType.ePoslovanje, payloadXml))
        Assert.Null(odgovor)
        ' Splitting on both CRLF and LF, without empty entries, makes the check independent of
        ' line endings.
        Assert.Equal({"Request refused", "API key is missing.", "SoftwareId is missing."}, poruka.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))

        ' Replacing document number "42-1-1" with "0-0-0" produces a MojERacun error description.
        Assert.Contains("Opis greške :MojERacun: ", MsgBoxTekst(Sub() odgovor = Posalji(racun, ProviderType.MojERacun, payloadXml.Replace("42-1-1", "0-0-0"))))
        ' 9 is none of the three providers used above, so the send reports an unsupported
        ' provider.
        Assert.Contains("Nepodržani provider.", MsgBoxTekst(Sub() odgovor = Posalji(racun, CType(9, ProviderType), payloadXml)))
        ' An empty payload shows no message and still yields Nothing.
        Assert.Equal("", MsgBoxTekst(Sub() odgovor = Posalji(racun, ProviderType.MojERacun, "")))
        Assert.Null(odgovor)

        ' None of the failed sends stored a record or marked the invoice.
        Assert.Equal(0, Upit(connString, "SELECT * FROM ERacuni").Rows.Count)
        Assert.Equal(0, eRacuni.TablicaDokumenti.Rows.Count)
        Assert.Equal(0, CInt(racun("POSLANO")))
    End Sub

    <Fact>
    Public Sub GetApiKeyAsync_KljucZaPrijavu()
        Dim kljuc As String = slanje.GetApiKeyAsync(ProviderType.ePoslovanje, "korisnik", "lozinka").Result
        Assert.NotEmpty(kljuc)
        ' The same credentials yield the same key twice. Fina returns an empty key.
        Assert.Equal(kljuc, slanje.GetApiKeyAsync(ProviderType.ePoslovanje, "korisnik", "lozinka").Result)
        Assert.NotEmpty(slanje.GetApiKeyAsync(ProviderType.MojERacun, "korisnik", "lozinka").Result)
        Assert.Equal("", slanje.GetApiKeyAsync(ProviderType.Fina, "korisnik", "lozinka").Result)

        Dim odbijen As String = Nothing
        ' With an empty password the message names the provider, and the call returns "".
        Assert.Contains("Provider: MojERacun", MsgBoxTekst(Sub() odbijen = slanje.GetApiKeyAsync(ProviderType.MojERacun, "korisnik", "").Result))
        Assert.Equal("", odbijen)
    End Sub

End Class
