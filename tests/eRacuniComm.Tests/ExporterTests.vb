Imports System.IO

''' <summary>
''' Each test gets a fresh database, fresh company options and its own ERacuniSlanjeRacuna tables,
''' since xUnit builds a new instance of the class for every test.
''' </summary>
Public Class ExporterTests

    Private ReadOnly slanje As New ERacuniSlanjeRacuna()

    Public Sub New()
        NovaBaza()
        NovaTvrtka()
    End Sub

    ''' <summary>
    ''' Exports through Payload, requires the exact utf-8 XML declaration at the very start of the
    ''' text, then parses the text for the asserts.
    ''' </summary>
    Private Function Izvezi(racun As DataRow, Optional exporter As Exporter = Nothing) As XDocument
        Dim xml As String = Payload(slanje, racun, exporter)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", xml)
        Return XDocument.Parse(xml)
    End Function

    ''' <summary>Header id with a single line of category O or E instead of the two S lines.</summary>
    Private Function RacunBezPDV(id As Integer, kategorija As String, razlog As String) As DataRow
        ' Select returns arrays, so deleting the invoice's two lines and two tax rows inside the
        ' loop does not disturb the iteration.
        Dim racun As DataRow = NoviRacun(slanje, id)
        For Each redak As DataRow In Stavke(slanje, id).Concat(Porezi(slanje, id))
            redak.Delete()
        Next
        ' Adds one line of 1 x 100 at 0% and one matching tax row, so the header totals become a
        ' base of 100, tax of 0 and a total of 100.
        DodajStavku(slanje, id, 1, 1, "Izvoz", 1D, 100D, 0D, kategorija, "HR:" & kategorija, razlog)
        DodajPorez(slanje, id, 1, 100D, 0D, kategorija, "HR:" & kategorija, razlog)
        racun("IZNOS_BEZ_POREZA") = 100D : racun("IZNOS_POREZA") = 0D : racun("IZNOS_UKUPNO") = 100D
        Return racun
    End Function

    <Fact>
    Public Sub ExportERacunXML_KompletanRacunDajeUBLInvoice()
        Dim invoice As XElement = Izvezi(NoviRacun(slanje, 7)).Root

        Assert.Equal(Inv + "Invoice", invoice.Name)
        Assert.Equal({Cac, Cbc, Ext, HrExt}, {"cac", "cbc", "ext", "hrextac"}.Select(Function(p) invoice.GetNamespaceOfPrefix(p)))
        Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2", invoice.GetNamespaceOfPrefix("sig").NamespaceName)
        ' The root's children must come in exactly this order; the two InvoiceLine elements are
        ' the two lines NoviRacun adds, and there are no reference elements because nothing was
        ' saved for this document.
        Assert.Equal({"UBLExtensions", "ProfileID", "ID", "CopyIndicator", "IssueDate", "IssueTime", "DueDate", "InvoiceTypeCode",
                      "DocumentCurrencyCode", "AccountingSupplierParty", "AccountingCustomerParty", "Delivery", "PaymentMeans",
                      "TaxTotal", "LegalMonetaryTotal", "InvoiceLine", "InvoiceLine"},
                     invoice.Elements().Select(Function(e) e.Name.LocalName))
        ' The first UBLExtension's content holds an UBLDocumentSignatures element in the signature
        ' namespace declared on the root.
        Assert.NotNull(invoice.Element(Ext + "UBLExtensions").Element(Ext + "UBLExtension").Element(Ext + "ExtensionContent").
                       Element("{urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2}UBLDocumentSignatures"))
        Assert.Equal("7-1-1", invoice.Element(Cbc + "ID").Value)
        Assert.Equal("2026-12-15", invoice.Element(Cbc + "IssueDate").Value)
        Assert.Equal("10:30:00", invoice.Element(Cbc + "IssueTime").Value)
        Assert.Equal("2027-01-14", invoice.Element(Cbc + "DueDate").Value)

        Dim prodavatelj As XElement = invoice.Element(Cac + "AccountingSupplierParty")
        Dim party As XElement = prodavatelj.Element(Cac + "Party")
        Assert.Equal("9934", party.Element(Cbc + "EndpointID").Attribute("schemeID").Value)
        Assert.Equal("9934:" & OIBTvrtke, party.Element(Cac + "PartyIdentification").Element(Cbc + "ID").Value)
        ' The seller's address is written as separate street-name and house-number elements.
        Assert.Equal("Ilica", party.Element(Cac + "PostalAddress").Element(Cbc + "StreetName").Value)
        Assert.Equal("12", party.Element(Cac + "PostalAddress").Element(Cbc + "BuildingNumber").Value)
        Assert.Equal("HR" & OIBTvrtke, party.Element(Cac + "PartyTaxScheme").Element(Cbc + "CompanyID").Value)
        ' The seller contact ID is the operator's OIB from the header row;
        ' ExportERacunXML_PrazanOperaterOIBUzimaIzGlavne covers the case where that column is
        ' empty.
        Assert.Equal("98765432106", prodavatelj.Element(Cac + "SellerContact").Element(Cbc + "ID").Value)
        Dim kupac As XElement = invoice.Element(Cac + "AccountingCustomerParty").Element(Cac + "Party")
        Assert.Equal("Savska cesta", kupac.Element(Cac + "PostalAddress").Element(Cbc + "StreetName").Value)
        Assert.Equal("HR" & OIBKupca, kupac.Element(Cac + "PartyTaxScheme").Element(Cbc + "CompanyID").Value)

        Dim placanje As XElement = invoice.Element(Cac + "PaymentMeans")
        Assert.Equal("30", placanje.Element(Cbc + "PaymentMeansCode").Value)
        ' PaymentID joins HR, the MODEL column and POZIV_NA_BROJ, so model 01 and 7-2026 give HR01
        ' 7-2026.
        Assert.Equal("HR01 7-2026", placanje.Element(Cbc + "PaymentID").Value)
        ' The IBAN from the company options appears here with its spaces removed.
        Assert.Equal("HR1210010051863000160", placanje.Element(Cac + "PayeeFinancialAccount").Element(Cbc + "ID").Value)

        Dim porezi As XElement = invoice.Element(Cac + "TaxTotal")
        ' The tax total of 31.5 is 25% of 100 plus 13% of 50, that is 25 + 6.5; amounts are
        ' written without trailing zeros, so 25 rather than 25.00.
        Assert.Equal("31.5", porezi.Element(Cbc + "TaxAmount").Value)
        Assert.Equal({"25", "13"}, porezi.Elements(Cac + "TaxSubtotal").Select(Function(s) s.Element(Cac + "TaxCategory").Element(Cbc + "Percent").Value))
        Assert.Equal({"25", "6.5"}, porezi.Elements(Cac + "TaxSubtotal").Select(Function(s) s.Element(Cbc + "TaxAmount").Value))
        Dim ukupno As XElement = invoice.Element(Cac + "LegalMonetaryTotal")
        ' 150 is the header's base, and the payable 181.5 is 150 + 31.5.
        Assert.Equal("150", ukupno.Element(Cbc + "TaxExclusiveAmount").Value)
        Assert.Equal("181.5", ukupno.Element(Cbc + "PayableAmount").Value)

        Dim stavke = invoice.Elements(Cac + "InvoiceLine").ToList()
        Assert.Equal("H87", stavke(0).Element(Cbc + "InvoicedQuantity").Attribute("unitCode").Value)
        Assert.Equal("100", stavke(0).Element(Cbc + "LineExtensionAmount").Value)
        Assert.Equal("62.01.11", stavke(1).Element(Cac + "Item").Element(Cac + "CommodityClassification").Element(Cbc + "ItemClassificationCode").Value)
        ' Absent values must not be written as xsi:nil elements.
        Assert.DoesNotContain("xsi:nil", invoice.ToString())
    End Sub

    <Fact>
    Public Sub ExportERacunXML_ZaokruzujePoOpcijamaTvrtke()
        ' With one price decimal, 181.45 must round to 181.5, so a midpoint is rounded away from
        ' zero and not to the even 181.4.
        kOpcijeTvrtka.FakturaCijenaDecimala = 1
        Dim racun As DataRow = NoviRacun(slanje, 8)
        racun("IZNOS_UKUPNO") = 181.45D
        Assert.Equal("181.5", Izvezi(racun).Root.Element(Cac + "LegalMonetaryTotal").Element(Cbc + "PayableAmount").Value)
    End Sub

    <Fact>
    Public Sub ExportERacunXML_NepotpuniRacunNabrajaSvakiNedostatak()
        ' The exporter is created here so that its ErrorMessage can be read after a failed export.
        Dim exporter As New Exporter(1, kOpcijeLokalno)
        Dim racun As DataRow = NoviRacun(slanje, 9)
        racun("VALUTA") = DBNull.Value
        racun("ADRESA_PRIMATELJ") = "Savska"
        ' An incomplete invoice gives an empty payload, and ErrorMessage names every problem
        ' found, here both the missing currency and the address without a house number.
        Assert.Equal("", Payload(slanje, racun, exporter))
        Assert.Contains("(cbc:DocumentCurrencyCode)", exporter.ErrorMessage)
        Assert.Contains("Kućni broj primatelja", exporter.ErrorMessage)

        Dim mjesoviti As DataRow = NoviRacun(slanje, 10)
        ' Adding a line of category O next to the two S lines mixes the categories, and the same
        ' exporter refuses the invoice with a message that quotes the category's description.
        DodajStavku(slanje, 10, 3, 3, "Izvan PDV-a", 1D, 10D, 0D, "O", "HR:O", "Ne podliježe")
        Assert.Equal("", Payload(slanje, mjesoviti, exporter))
        Assert.Contains("""Ne podliježe PDV-u""", exporter.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ExportERacunXML_PrazanOperaterOIBUzimaIzGlavne()
        ' A fresh master table holds operator 4, and with the header's OperaterOIB empty the
        ' exporter takes the OIB for IDOperater from that table.
        kGlavna = New Baza.Glavna()
        kGlavna.TablaOperateri.Rows.Add(4, "55555555551")
        Dim racun As DataRow = NoviRacun(slanje, 11)
        racun("OperaterOIB") = ""
        racun("IDOperater") = 4
        Dim kontakt As XElement = Izvezi(racun).Root.Element(Cac + "AccountingSupplierParty").Element(Cac + "SellerContact")
        Assert.Equal("55555555551", kontakt.Element(Cbc + "ID").Value)
    End Sub

    <Fact>
    Public Sub ExportERacunXML_KategorijaOBezPDVIdentifikatora()
        Dim exporter As New Exporter(1, kOpcijeLokalno)
        Dim invoice As XElement = Izvezi(RacunBezPDV(12, "O", "Ne podliježe oporezivanju"), exporter).Root

        ' For category O neither party gets a PartyTaxScheme, and no TaxCategory in the cac
        ' namespace carries a Percent.
        Assert.Empty(invoice.Descendants(Cac + "PartyTaxScheme"))
        Assert.Empty(invoice.Descendants(Cbc + "Percent").Where(Function(p) p.Parent.Name.Namespace = Cac))
        Dim hr As XElement = invoice.Descendants(HrExt + "HRFISK20Data").Single()
        Assert.Equal("O", hr.Element(HrExt + "HRTaxTotal").Element(HrExt + "HRTaxSubtotal").Element(HrExt + "HRTaxCategory").Element(Cbc + "ID").Value)
        Dim hrUkupno As XElement = hr.Element(HrExt + "HRLegalMonetaryTotal")
        ' In the HR extension the line's 100 counts as out of scope of VAT, which leaves a taxable
        ' base of 0.
        Assert.Equal("0", hrUkupno.Element(Cbc + "TaxExclusiveAmount").Value)
        Assert.Equal("100", hrUkupno.Element(HrExt + "OutOfScopeOfVATAmount").Value)
        ' There are two UBLExtension elements: the signature one and the one holding HRFISK20Data.
        Assert.Equal(2, invoice.Element(Ext + "UBLExtensions").Elements(Ext + "UBLExtension").Count())

        ' The same exporter, used for the next document, gives that one its VAT identifiers again.
        Assert.Equal(2, Izvezi(NoviRacun(slanje, 13), exporter).Root.Descendants(Cac + "PartyTaxScheme").Count())
    End Sub

    <Fact>
    Public Sub ExportERacunXML_KategorijaEUHRProsirenju()
        Dim invoice As XElement = Izvezi(RacunBezPDV(14, "E", "Oslobođeno po čl. 39")).Root

        ' Unlike O, category E keeps both parties' VAT identifiers.
        Assert.Equal(2, invoice.Descendants(Cac + "PartyTaxScheme").Count())
        Dim kategorija As XElement = invoice.Element(Cac + "TaxTotal").Element(Cac + "TaxSubtotal").Element(Cac + "TaxCategory")
        Assert.Equal("Oslobođeno po čl. 39", kategorija.Element(Cbc + "TaxExemptionReason").Value)
        Dim hr As XElement = invoice.Descendants(HrExt + "HRFISK20Data").Single()
        Dim hrKategorija As XElement = hr.Element(HrExt + "HRTaxTotal").Element(HrExt + "HRTaxSubtotal").Element(HrExt + "HRTaxCategory")
        Assert.Equal("E", hrKategorija.Element(Cbc + "ID").Value)
        Assert.Equal("Oslobođeno po čl. 39", hrKategorija.Element(Cbc + "TaxExemptionReason").Value)
        ' For E no HRLegalMonetaryTotal is written, unlike for O.
        Assert.Null(hr.Element(HrExt + "HRLegalMonetaryTotal"))
    End Sub

    <Fact>
    Public Sub ExportERacunXML_SpremljeneReferenceIObracunPoNaplati()
        ' The extension is saved for document type 1 through kOpcijeLokalno's connection, and the
        ' type 1 exporter on the same options reads these values back when it exports header 15.
        Dim ekstenzija As New ERacunEkstenzija(kOpcijeLokalno.ConnectionString, 1, 15)
        ekstenzija.ReferencaNarudzbenica = "NAR-1" : ekstenzija.ReferencaOtpremnica = "OTP-1" : ekstenzija.ReferencaUgovor = "UG-1"
        ekstenzija.ReferencaProjekt = "PRJ-1" : ekstenzija.ReferencaKupac = "KUP-1" : ekstenzija.ProfileID = "P3"
        ekstenzija.InvoiceTypeCode = 381 : ekstenzija.HRObracunPDVPoNaplati = "Obračun po naplaćenoj naknadi"
        Assert.True(ekstenzija.Spremi())

        Dim invoice As XElement = Izvezi(NoviRacun(slanje, 15)).Root
        Assert.Equal("NAR-1", invoice.Element(Cac + "OrderReference").Element(Cbc + "ID").Value)
        Assert.Equal("OTP-1", invoice.Element(Cac + "DespatchDocumentReference").Element(Cbc + "ID").Value)
        Assert.Equal("UG-1", invoice.Element(Cac + "ContractDocumentReference").Element(Cbc + "ID").Value)
        Assert.Equal("PRJ-1", invoice.Element(Cac + "ProjectReference").Element(Cbc + "ID").Value)
        Assert.Equal("KUP-1", invoice.Element(Cbc + "BuyerReference").Value)
        Assert.Equal("P3", invoice.Element(Cbc + "ProfileID").Value)
        Assert.Equal("381", invoice.Element(Cbc + "InvoiceTypeCode").Value)
        ' The VAT-on-payment text is written inside the HR extension namespace.
        Assert.Equal("Obračun po naplaćenoj naknadi", invoice.Descendants(HrExt + "HRObracunPDVPoNaplati").Single().Value)
    End Sub

    <Fact>
    Public Sub ExportERacunXML_PopustStavkeIZbrojPoPorezu()
        Dim exporter As New Exporter(1, kOpcijeLokalno)
        Dim racun As DataRow = NoviRacun(slanje, 16)
        Dim artikli() As DataRow = Stavke(slanje, 16)
        ' The lines get discounts of 10 and 5, and moving the second line to TBP 1 puts both
        ' discounts in the 25% tax group.
        artikli(0)("AllowanceChargeAmount") = 10D
        artikli(1)("AllowanceChargeAmount") = 5D
        artikli(1)("TBP") = 1

        ' Exporting twice with one exporter must give the same result, so sums are not carried
        ' over from the previous call.
        For pokusaj As Integer = 1 To 2
            Dim invoice As XElement = Izvezi(racun, exporter).Root
            Dim popustStavke As XElement = invoice.Element(Cac + "InvoiceLine").Element(Cac + "AllowanceCharge")
            Assert.Equal("10", popustStavke.Element(Cbc + "Amount").Value)
            ' The line's base amount is its 2 x 50 = 100.
            Assert.Equal("100", popustStavke.Element(Cbc + "BaseAmount").Value)
            Dim popust As XElement = invoice.Elements(Cac + "AllowanceCharge").Single()
            Assert.Equal("false", popust.Element(Cbc + "ChargeIndicator").Value)
            ' The document-level allowance sums the line discounts of one tax group, 10 + 5 = 15,
            ' at that group's 25%.
            Assert.Equal("15", popust.Element(Cbc + "Amount").Value)
            Assert.Equal("25", popust.Element(Cac + "TaxCategory").Element(Cbc + "Percent").Value)
        Next
    End Sub

    <Fact>
    Public Sub ExportERacun_UgradjujePrivitkeIPiseDatotekuSBOM()
        Dim pdf As String = Path.Combine(Path.GetTempPath(), "racun-17.pdf")
        Dim prilog As String = Path.Combine(Path.GetTempPath(), "prilog-17.txt")
        File.WriteAllBytes(pdf, {37, 80, 68, 70})
        File.WriteAllText(prilog, "prilog")
        ' With the PDF option on, FULL_FILE_NAME is embedded as the first
        ' AdditionalDocumentReference, and Privitci adds the text file after it.
        kOpcijeTvrtka.eRacuniPDF = True
        Dim racun As DataRow = NoviRacun(slanje, 17)
        racun("FULL_FILE_NAME") = pdf
        racun("Privitci") = prilog

        Dim invoice As XElement = Izvezi(racun).Root
        Dim prilozi = invoice.Elements(Cac + "AdditionalDocumentReference").ToList()
        Assert.Equal({"racun-17.pdf", "prilog-17.txt"}, prilozi.Select(Function(p) p.Element(Cbc + "ID").Value))
        Dim sadrzaj As XElement = prilozi(0).Element(Cac + "Attachment").Element(Cbc + "EmbeddedDocumentBinaryObject")
        Assert.Equal("application/pdf", sadrzaj.Attribute("mimeCode").Value)
        Assert.Equal("racun-17.pdf", sadrzaj.Attribute("filename").Value)
        ' The embedded Base64 must decode to exactly the four bytes written to the file.
        Assert.Equal({37, 80, 68, 70}, Convert.FromBase64String(sadrzaj.Value).Select(Function(b) CInt(b)))

        Dim datoteka As String = Path.Combine(Path.GetTempPath(), "racun-17.xml")
        ' ExportERacun writes the same XML to disk with a fresh exporter; the file's first three
        ' bytes are checked below, and the file must parse to a tree equal to the payload's.
        Assert.True(New Exporter(1, kOpcijeLokalno).ExportERacun(racun, Stavke(slanje, 17), Porezi(slanje, 17), datoteka, pdf, 1))
        Assert.Equal({&HEF, &HBB, &HBF}, File.ReadAllBytes(datoteka).Take(3).Select(Function(b) CInt(b)))
        Assert.True(XNode.DeepEquals(invoice, XDocument.Load(datoteka).Root))
    End Sub

    <Fact>
    Public Sub ExportToXml_StavkaPoRedoslijeduShemeIRazdobljeSeCitaNatrag()
        ' The properties are set out of schema order, yet ExportToXml must still write Description
        ' before Name and the buyer's identification before the seller's.
        Dim stavka As XElement = XElement.Parse(Exporter.ExportToXml(New Item With {
            .Name = "Usluga", .Description = "Opis", .SellersItemIdentification = New ItemIdentification With {.ID = "P1"},
            .BuyersItemIdentification = New ItemIdentification With {.ID = "K1"}}))
        Assert.Equal({"Description", "Name", "BuyersItemIdentification", "SellersItemIdentification"}, stavka.Elements().Select(Function(e) e.Name.LocalName))

        Dim xml As String = Exporter.ExportToXml(New InvoicePeriod With {.StartDate = New Date(2026, 12, 1), .EndDate = New Date(2026, 12, 31)})
        ' Dates are written as date-only text, and the serializer reads them back into the
        ' nullable StartDate and EndDate.
        Assert.Equal({"2026-12-01", "2026-12-31"}, {"StartDate", "EndDate"}.Select(Function(k) XElement.Parse(xml).Element(Cbc + k).Value))
        Dim razdoblje = CType(New Xml.Serialization.XmlSerializer(GetType(InvoicePeriod)).Deserialize(New StringReader(xml)), InvoicePeriod)
        Assert.Equal({New Date(2026, 12, 1), New Date(2026, 12, 31)}, {razdoblje.StartDate.Value, razdoblje.EndDate.Value})
    End Sub

End Class
