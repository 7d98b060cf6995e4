' Turns one invoice held as DataRows (a header row, item rows and tax rows) into an EURacun object
' and serializes it as UBL Invoice XML, either to a string or to a file. ExportERacun and
' ExportERacunXML store the rows in fields and run ValidateMandatoryFields first. That method also
' sets jeOslobodjenPDV and may write an operator OIB back into the header row. Only then does
' CreateHRUBLInvoice call the Create* builders, which all fill the shared invoice field.
' CreateInvoiceLines must run before CreateAllowanceCharge, because it sums per-tax discounts in
' mTablicaInvoicePopusti, which CreateAllowanceCharge turns into document-level allowances. After
' the totals are built, VAT identifiers may be cleared, Croatian extension data is added and files
' are embedded as attachments.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Tipovi

''' <summary>
''' Every export overwrites the row fields, invoice, jeOslobodjenPDV and the discount table. Two
''' exports running at the same time on one instance would therefore read and write each other's
''' state.
''' </summary>
Public Class Exporter

    Private mRedakRacun As DataRow
    Private mRedoviArtikli() As DataRow
    Private mRedoviPorezi() As DataRow
    ''' <summary>
    ''' One row per document and tax (IDDokument, IDPorez) holds the summed line discounts and a
    ''' cloned TaxCategory. It is cleared at the start of each CreateInvoiceLines and read by
    ''' CreateAllowanceCharge.
    ''' </summary>
    Private mTablicaInvoicePopusti As DataTable
    Private invoice As EURacun
    ''' <summary>
    ''' Taken from the constructor and used only for the ERacunEkstenzija lookup. Validation uses
    ''' the document kind passed to each export call instead.
    ''' </summary>
    Private mVrstaDokument As Integer

    Private jeOslobodjenPDV As Boolean = False

    ''' <summary>
    ''' Assigned only on failure, either by validation or by a caught exception. Callers should read
    ''' it after a False, empty or "False" result, because a successful export does not reset it.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            _ErrorMessage = value
        End Set
    End Property

    Private _ErrorMessage As String

    ''' <summary>
    ''' Besides storing the document kind, this hands the local options to kOpcijeLokalno, which is
    ''' not a field of this class. CreateInvoiceReference later reads its ConnectionString.
    ''' </summary>
    Public Sub New(_vrstaDokumenta As Integer, _opcijeLokalno As Tipovi.OpcijeLokalno)
        kOpcijeLokalno = _opcijeLokalno
        mVrstaDokument = _vrstaDokumenta

        mTablicaInvoicePopusti = New DataTable("Popusti")
        With mTablicaInvoicePopusti.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("TaxCategory", GetType(TaxCategory))
            .Add("Iznos", GetType(Decimal))
            .Add("RBR", GetType(Integer))
            ' With RBR auto-incremented and non-null, Rows.Add can be given only the first four
            ' values and RBR is filled in automatically.
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
        End With
    End Sub

    ''' <summary>
    ''' Generic so any serializable object can be written. It returns the whole XML document as one
    ''' string, indented by two spaces.
    ''' </summary>
    Public Shared Function ExportToXml(Of T)(ByVal obj As T) As String
        Dim serializer As New XmlSerializer(GetType(T))
        Dim namespaces = New XmlSerializerNamespaces()

        ' The empty prefix makes the Invoice namespace the default one, so root elements carry no
        ' prefix, while the other entries fix the cac, cbc, ext and related prefixes used in the
        ' output.
        namespaces.Add("", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        namespaces.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        namespaces.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        namespaces.Add("cct", "urn:un:unece:uncefact:data:specification:CoreComponentTypeSchemaModule:2")
        namespaces.Add("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        namespaces.Add("hrextac", "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1")
        namespaces.Add("p3", "urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")
        namespaces.Add("sac", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")
        namespaces.Add("sig", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")

        ' UTF8Encoding(False) writes no byte-order mark into the XML. ExportToFile adds its own
        ' BOM when saving.
        Dim settings As New XmlWriterSettings With {
        .Indent = True,
        .IndentChars = "  ",
        .Encoding = New UTF8Encoding(False)
        }

        Using writer As New Utf8StringWriter()
            Using xw As XmlWriter = XmlWriter.Create(writer, settings)
                ' The inner Using must close the XmlWriter before writer.ToString is read, so that
                ' buffered output is flushed into the string.
                serializer.Serialize(xw, obj, namespaces)
            End Using
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Any exception from serializing or writing the file propagates to the caller. When the method
    ''' returns, it always returns True. The file is saved as UTF-8 with a BOM and replaces an
    ''' existing file at filePath.
    ''' </summary>
    Public Shared Function ExportToFile(Of T)(ByVal obj As T, ByVal filePath As String) As Boolean
        Dim xmlString As String = ExportToXml(obj)
        ' Koristi UTF-8 encoding s BOM-om
        Dim utf8WithBom As New UTF8Encoding(True)
        ' Spremi datoteku s BOM-om
        File.WriteAllText(filePath, xmlString, utf8WithBom)
        Return True
    End Function


    ''' <summary>
    ''' Returns False with ErrorMessage set either when mandatory data is missing or when building
    ''' or writing throws. Validation must run first because it sets jeOslobodjenPDV and may fill
    ''' OperaterOIB in the row, and CreateHRUBLInvoice relies on both. The pdfFileName parameter is
    ''' not read here; embedded PDFs come from the row's FULL_FILE_NAME.
    ''' </summary>
    Public Function ExportERacun(_redakRacun As DataRow, _redoviArtikli() As DataRow, _redoviPorezi() As DataRow, filePath As String, pdfFileName As String, vrstaDokumenta As Integer) As Boolean
        mRedakRacun = _redakRacun
        mRedoviArtikli = _redoviArtikli
        mRedoviPorezi = _redoviPorezi

        Try
            Dim errors As List(Of String) = ValidateMandatoryFields(mRedakRacun, mRedoviArtikli, mRedoviPorezi, vrstaDokumenta)
            If errors.Count > 0 Then
                ' Each missing item is one "- ..." line, so the message lists every gap found, not
                ' just the first.
                ErrorMessage = "Nedostaju obavezni podaci za eRačun:" & vbCrLf & String.Join(vbCrLf, errors)
                Return False
            End If

            Dim HRUblInvoice As EURacun = CreateHRUBLInvoice(mRedakRacun)
            ' The Boolean result is not checked; a failed write surfaces as an exception and is
            ' reported through the Catch below.
            ExportToFile(Of EURacun)(HRUblInvoice, filePath)
            Return True

        Catch ex As Exception
            ErrorMessage = $"Greška pri serijalizaciji računa : {ex.Message}"
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same flow as ExportERacun without a file. It returns the XML text on success and an empty
    ''' string when validation fails. When an exception is caught, it returns the literal text
    ''' "False". In both failure cases ErrorMessage holds the reason.
    ''' </summary>
    Public Function ExportERacunXML(_redakRacun As DataRow, _redoviArtikli() As DataRow, _redoviPorezi() As DataRow, VrstaDokumenta As Integer) As String
        Dim xmlResult As String = String.Empty
        mRedakRacun = _redakRacun
        mRedoviArtikli = _redoviArtikli
        mRedoviPorezi = _redoviPorezi

        Try
            Dim errors As List(Of String) = ValidateMandatoryFields(mRedakRacun, mRedoviArtikli, mRedoviPorezi, VrstaDokumenta)
            If errors.Count > 0 Then
                ErrorMessage = "Nedostaju obavezni podaci za eRačun:" & vbCrLf & String.Join(vbCrLf, errors)
                Return String.Empty
            End If

            Dim HRUblInvoice As EURacun = CreateHRUBLInvoice(mRedakRacun)
            xmlResult = ExportToXml(Of EURacun)(HRUblInvoice)

        Catch ex As Exception
            ErrorMessage = $"Greška pri serijalizaciji računa : {ex.Message}"
            xmlResult = "False"
        End Try

        Return xmlResult

    End Function

    ''' <summary>
    ''' Collects every problem instead of stopping at the first, so the user sees all gaps at once.
    ''' The header row columns other than BROJ_RACUNA are indexed directly, so a missing column
    ''' throws, and the callers' Try turns that into ErrorMessage. This method also has side
    ''' effects: it sets jeOslobodjenPDV and can write OperaterOIB into redakRacun.
    ''' </summary>
    Private Function ValidateMandatoryFields(redakRacun As DataRow, redoviArtikli() As DataRow, redoviPorezi() As DataRow, VrstaDokumenta As Integer) As List(Of String)
        Dim errors As New List(Of String)

        ' Podaci o računu
        If String.IsNullOrWhiteSpace(If(redakRacun.Table.Columns.Contains("BROJ_RACUNA"), redakRacun("BROJ_RACUNA").ToString().Trim(), String.Empty)) Then
            errors.Add("- Broj računa (cbc:ID)")
        End If

        ' FormatDate returns Nothing for DBNull or text that DateTime.TryParse rejects, so an
        ' unparsable date is reported the same way as a missing one.
        If String.IsNullOrWhiteSpace(FormatDate(redakRacun("DATUM_RACUNA"))) Then
            errors.Add("- Datum izdavanja (cbc:IssueDate)")
        End If

        ' FormatTime accepts forms such as "9:05" or "09:05:00"; anything it cannot parse is
        ' reported as a missing issue time.
        If String.IsNullOrWhiteSpace(FormatTime(redakRacun("VRIJEME_RACUNA"))) Then
            errors.Add("- Vrijeme izdavanja (cbc:IssueTime)")
        End If

        If String.IsNullOrWhiteSpace(FormatDate(redakRacun("DATUM_PLACANJA"))) Then
            errors.Add("- Datum dospijeća (cbc:DueDate)")
        End If

        If String.IsNullOrWhiteSpace(redakRacun("VALUTA").ToString()) Then
            errors.Add("- Valuta dokumenta (cbc:DocumentCurrencyCode)")
        End If

        ' Podaci o pošiljatelju (SupplierParty)
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.OIB) Then
            errors.Add("- OIB izdavatelja (cbc:PartyIdentification/ID)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.NazivTvrtke) Then
            errors.Add("- Naziv izdavatelja (cbc:RegistrationName)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Adresa) Then
            errors.Add("- Adresa izdavatelja (cbc:StreetName)")
        End If

        ' The same rule as in CreateSupplierParty decides where the building number comes from: an
        ' explicit AdresaKBR wins, otherwise it is taken from Adresa through DajAdresaSubstring
        ' with False.
        Dim kbr As String = String.Empty
        If kOpcijeTvrtka.AdresaKBR.Length > 0 Then
            kbr = kOpcijeTvrtka.AdresaKBR
        Else
            kbr = DajAdresaSubstring(kOpcijeTvrtka.Adresa, False)
        End If
        If String.IsNullOrWhiteSpace(kbr) Then
            errors.Add("- Kućni broj pošiljatelja (cbc:BuildingNumber)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Sjediste) Then
            errors.Add("- Grad izdavatelja (cbc:CityName)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Posta) Then
            errors.Add("- Poštanski broj izdavatelja (cbc:PostalZone)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniCountryCode) Then
            errors.Add("- Država izdavatelja (cac:Country/cbc:IdentificationCode)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniTaxSchemeId) Then
            errors.Add("- TaxScheme ID izdavatelja (cac:PartyTaxScheme/cbc:ID)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.OdgovornaOsoba) Then
            errors.Add("- Kontakt ime izdavatelja (cac:Contact/cbc:Name)")
        End If

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Mail) Then
            errors.Add("- Kontakt e-mail izdavatelja (cac:Contact/cbc:ElectronicMail)")
        End If

        ' Primatelj (CustomerParty)
        If String.IsNullOrWhiteSpace(redakRacun("OIB_PRIMATELJ").ToString()) Then
            errors.Add("- OIB primatelja (cac:AccountingCustomerParty/cbc:EndpointID)")
        End If

        If String.IsNullOrWhiteSpace(redakRacun("NAZIV_PRIMATELJ").ToString()) Then
            errors.Add("- Naziv primatelja (cbc:RegistrationName)")
        End If

        If String.IsNullOrWhiteSpace(redakRacun("ADRESA_PRIMATELJ").ToString()) Then
            errors.Add("- Adresa primatelja (cbc:StreetName)")
        End If

        ' The building number is only checked when an address exists, so an empty address produces
        ' one error instead of two.
        If redakRacun("ADRESA_PRIMATELJ").ToString().Length > 0 Then
            kbr = DajAdresaSubstring(redakRacun("ADRESA_PRIMATELJ").ToString(), False)
            If String.IsNullOrWhiteSpace(kbr) Then
                errors.Add("- Kućni broj primatelja (cbc:BuildingNumber)")
            End If
        End If

        If String.IsNullOrWhiteSpace(redakRacun("SJEDISTE_PRIMATELJ").ToString()) Then
            errors.Add("- Grad primatelja (cbc:CityName)")
        End If

        If String.IsNullOrWhiteSpace(redakRacun("POSTA_PRIMATELJ").ToString()) Then
            errors.Add("- Poštanski broj primatelja (cbc:PostalZone)")
        End If

        ' Kontakt operatera
        If String.IsNullOrWhiteSpace(redakRacun("OperaterOIB").ToString()) AndAlso redakRacun("OperaterOIB").ToString().Length = 0 Then
            Dim operOIB As String = kGlavna.Operater_DajOIB(CInt(redakRacun("IDOperater")))
            If operOIB.Length = 0 Then
                errors.Add("- Operater OIB (cac:SellerContact/cbc:ID)")
            Else
                redakRacun("OperaterOIB") = operOIB
            End If
        End If

        If String.IsNullOrWhiteSpace(redakRacun("OperaterNaziv").ToString()) Then
            errors.Add("- Operater naziv (cac:SellerContact/cbc:Name)")
        End If

        ' Plaćanje
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.IBAN) Then
            errors.Add("- IBAN izdavatelja (cac:PayeeFinancialAccount/cbc:ID)")
        End If

        ' Napomena za plaćanje
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja) Then
            errors.Add("- Opis plaćanja (cbc:InstructionNote)")
        End If

        ' Stavke računa i porezi
        Dim stavkaIma100 As Boolean = False
        Dim stavkaImaOsim100 As Boolean = False
        If redoviArtikli Is Nothing OrElse redoviArtikli.Length = 0 Then
            errors.Add("- Nema stavki (cac:InvoiceLine)")
        Else
            For Each stavka As DataRow In redoviArtikli
                ' "?" stands in for the line number in messages when the item table has no RBR
                ' column.
                Dim rbr As String = If(stavka.Table.Columns.Contains("RBR"), stavka("RBR").ToString(), "?")

                If String.IsNullOrWhiteSpace(stavka("Naziv").ToString()) Then
                    errors.Add($"- Stavka {rbr}: Naziv (cbc:Name)")
                End If

                If String.IsNullOrWhiteSpace(stavka("unitCode").ToString()) Then
                    errors.Add($"- Stavka {rbr}: Jedinica mjere (cbc:InvoicedQuantity/@unitCode)")
                End If

                ' KPD2025 is required only for document kinds below 3. For other kinds a line
                ' without it still passes, and CreateInvoiceLines then omits the classification.
                If VrstaDokumenta < 3 AndAlso String.IsNullOrWhiteSpace(stavka("KPD2025").ToString()) Then
                    errors.Add($"- Stavka {rbr}: KPD2025 (cbc:ItemClassificationCode)")
                End If

                ' Quantity, line amount and price are only flagged when the column exists and
                ' holds DBNull. CreateInvoiceLines converts these columns with CDec, so a missing
                ' column or another non-numeric value fails there instead.
                If stavka.Table.Columns.Contains("InvoicedQuantity") AndAlso IsDBNull(stavka("InvoicedQuantity")) Then
                    errors.Add($"- Stavka {rbr}: Količina (cbc:InvoicedQuantity)")
                End If

                If stavka.Table.Columns.Contains("LineExtensionAmount") AndAlso IsDBNull(stavka("LineExtensionAmount")) Then
                    errors.Add($"- Stavka {rbr}: Iznos bez poreza (cbc:LineExtensionAmount)")
                End If

                If stavka.Table.Columns.Contains("Cijena") AndAlso IsDBNull(stavka("Cijena")) Then
                    errors.Add($"- Stavka {rbr}: Cijena (cbc:PriceAmount)")
                End If

                ' CategoryID koji je ujedno i TaxCategory/ID
                Dim categoryId As String = stavka("CategoryID").ToString().Trim()
                If String.IsNullOrWhiteSpace(categoryId) Then
                    errors.Add($"- Stavka {rbr}: TaxCategory ID (cbc:ID)")
                End If

                ' Porez Stopa je ujedno i Percent
                Dim stavkaImaStopu As Boolean = False
                If stavka.Table.Columns.Contains("POREZ_STOPA") Then
                    If IsDBNull(stavka("POREZ_STOPA")) Then stavkaImaStopu = True
                Else
                    stavkaImaStopu = True
                End If

                If stavkaImaStopu Then
                    errors.Add($"- Stavka {rbr}: Porezna stopa (cbc:Percent)")
                End If

                ' Categories E, O and AE (compared case-insensitively) need an XMLReason text,
                ' because it becomes TaxExemptionReason on the line's tax category.
                If categoryId.Equals("E", StringComparison.OrdinalIgnoreCase) OrElse categoryId.Equals("O", StringComparison.OrdinalIgnoreCase) OrElse categoryId.Equals("AE", StringComparison.OrdinalIgnoreCase) Then
                    If String.IsNullOrWhiteSpace(stavka("XMLReason").ToString()) Then
                        errors.Add($"- Stavka {rbr}: Razlog oslobođenja (cbc:TaxExemptionReason)")
                    End If
                End If
                ' Example: lines with categories S, O and S set both flags, which adds the
                ' mixed-category error and leaves jeOslobodjenPDV False. Lines O and O set only
                ' stavkaIma100, so jeOslobodjenPDV becomes True.
                If (String.Equals(categoryId, "O", StringComparison.OrdinalIgnoreCase)) Then
                    stavkaIma100 = True
                Else
                    stavkaImaOsim100 = True
                End If

            Next
            ' This is True only when every line is category O, and is set anew for each document.
            ' When it is True, CreateSupplierParty and CreateCustomerParty leave out
            ' PartyTaxScheme, so neither the seller nor the buyer VAT identifier is written.
            jeOslobodjenPDV = stavkaIma100 And Not stavkaImaOsim100
            ' An invoice that mixes category O with any other category is rejected, because the
            ' party VAT identifiers can then be neither kept for all lines nor dropped for all of
            ' them.
            If stavkaIma100 Then
                If stavkaImaOsim100 Then
                    errors.Add("- Račun sadrži porez koji je označen kao ""Ne podliježe PDV-u"" i neki od ostalih poreza koji nije tako označen !" & vbCrLf &
                               "To krši poslovno pravilo ""Račun koji sadrži stavku računa (BG-25) gdje je kod kategorije PDV-a obračunate stavke (BT-151) ""Not subject to VAT"" ne smije sadržavati PDV identifikacijski broj Prodavatelja (BT-31), PDV identifikacijski broj poreznog zastupnika Prodavatelja (BT-63) ili identifikacijski broj PDV-a Kupca (BT-48).""")

                End If
            End If

        End If

        Return errors
    End Function

    ''' <summary>
    ''' Order matters. The references are loaded first, and failing to load them aborts with an
    ''' exception. The invoice lines must be built before CreateAllowanceCharge, which reads the
    ''' discount table they fill. TaxTotal and LegalMonetaryTotal must exist before
    ''' CopyTaxTotalToHrExtension copies them. Attachments come last and only append to
    ''' AdditionalDocumentReference.
    ''' </summary>
    Private Function CreateHRUBLInvoice(mRedakRacun As DataRow) As EURacun

        ' Inicijalizacija HRUBLInvoice objekta
        invoice = New EURacun()
        Dim strHRObracunPDVPoNaplati As String
        ' Dodavanje referenci na račun
        If Not CreateInvoiceReference(strHRObracunPDVPoNaplati) Then Throw New InvalidOperationException(ErrorMessage)

        ' 1. Osnovni podaci o hrFiskData računu
        invoice.ID = mRedakRacun("BROJ_RACUNA").ToString() ' BR-HR-01
        ' Only the exact value "1" marks the invoice as a copy; any other value, including "0",
        ' leaves CopyIndicator at its default.
        If mRedakRacun("CopyIndicator").ToString().Trim().Length > 0 AndAlso mRedakRacun("CopyIndicator").ToString() = "1" Then
            invoice.CopyIndicator = True
        End If

        ' CDate parses using the current culture, while FormatDate in validation uses
        ' DateTime.TryParse. A value accepted by one of them is expected to be accepted by the
        ' other.
        invoice.IssueDate = CDate(mRedakRacun("DATUM_RACUNA").ToString()) ' BR-HR-15
        ' ParseTime goes through FormatTime, so IssueTime is Nothing when the stored time cannot
        ' be parsed.
        invoice.IssueTime = ParseTime(mRedakRacun("VRIJEME_RACUNA"))
        invoice.DueDate = If(Not String.IsNullOrWhiteSpace(FormatDate(mRedakRacun("DATUM_PLACANJA"))),
            CDate(mRedakRacun("DATUM_PLACANJA")),
            CType(Nothing, Date?))      ' BR-HR-11
        invoice.DocumentCurrencyCode = mRedakRacun("VALUTA").ToString() ' BR-HR-05

        ' 2. Pošiljatelj (Supplier)
        invoice.AccountingSupplierParty = CreateSupplierParty()

        ' BT-CN: operater (Seller contact)
        If mRedakRacun("OperaterOIB").ToString().Length > 0 AndAlso mRedakRacun("OperaterNaziv").ToString().Length > 0 Then
            invoice.AccountingSupplierParty.SellerContact = New SellerContact With {
                .ID = mRedakRacun("OperaterOIB").ToString(),
                .Name = mRedakRacun("OperaterNaziv").ToString()
            }
        End If

        ' 3. Primatelj (Customer)
        invoice.AccountingCustomerParty = CreateCustomerParty()

        ' 4. Informacije o dostavi
        invoice.Delivery = CreateInvoiceDelivery()

        ' 5. Sredstva plaćanja (IBAN)
        Dim sredstvaPlacanja As PaymentMeans = CreatePaymentMeans(mRedakRacun)
        ' CreatePaymentMeans returns Nothing when no IBAN is configured, and PaymentMeans is then
        ' left unset.
        If sredstvaPlacanja IsNot Nothing Then
            invoice.PaymentMeans = sredstvaPlacanja
        End If

        ' Any text in KOMENTAR becomes the PaymentTerms note; an empty or whitespace-only comment
        ' adds no PaymentTerms.
        Dim napomenaPlacanjeBezIBAN As String = mRedakRacun("KOMENTAR").ToString().Trim()
        If napomenaPlacanjeBezIBAN.Length > 0 Then
            invoice.PaymentTerms = New PaymentTerms With {
                .Note = napomenaPlacanjeBezIBAN
            }
        End If

        ' 6. Stavke računa (InvoiceLines)
        invoice.InvoiceLine = CreateInvoiceLines()

        ' 7. Popusti na ukupnom iznosu (AllowanceCharges)
        CreateAllowanceCharge()

        ' 8. Porezi na ukupnom iznosu (TaxTotal)
        invoice.TaxTotal = CreateTaxTotal()

        ' 9. Zbrojni iznosi (LegalMonetaryTotal)
        invoice.LegalMonetaryTotal = CreateLegalMonetaryTotal()

        ' 10. Ukloni PartyTaxScheme.CompanyId ako račun sadrži kategoriju koja ne podliježe PDV-u
        ApplyVatIdentifierRuleIfNeeded()

        ' BR-HR-09: copy global TaxTotal into HRFISK20Data when an E or O subtotal exists
        CopyTaxTotalToHrExtension(strHRObracunPDVPoNaplati)

        ' 12. Ugradnja dokumenata u XML
        If kOpcijeTvrtka.eRacuniPDF Then
            Dim pdfPath As String = String.Empty
            ' The PDF path is read only when eRacuniPDF is on. A DBNull, empty or nonexistent path
            ' is skipped quietly by AddAttachmentFromFile.
            If Not IsDBNull(mRedakRacun("FULL_FILE_NAME")) Then pdfPath = mRedakRacun("FULL_FILE_NAME").ToString().Trim()
            AddAttachmentFromFile(pdfPath)

        End If
        If mRedakRacun("Privitci").ToString().Length > 0 Then
            ' Privitci holds several file paths joined by the separator character shown. Empty
            ' pieces, for example from a trailing separator, are skipped, and each remaining path
            ' is embedded in list order.
            Dim priloziListaFilePath() As String = mRedakRacun("Privitci").ToString().Split("¸")
            If priloziListaFilePath.Length > 0 Then
                For i As Integer = 0 To priloziListaFilePath.Length - 1
                    If priloziListaFilePath(i).Length > 0 Then
                        AddAttachmentFromFile(priloziListaFilePath(i))
                    End If
                Next
            End If
        End If

        Return invoice
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and embeds it as Base64 under its file name, with a MIME
    ''' code chosen by extension. Missing files are skipped, and any read error is swallowed, so the
    ''' invoice is still produced without that attachment and ErrorMessage is not set.
    ''' </summary>
    Private Sub AddAttachmentFromFile(attachmentPath As String)
        If Not String.IsNullOrEmpty(attachmentPath) AndAlso File.Exists(attachmentPath) Then
            Try
                ' Učitaj datoteku i konvertiraj u Base64
                Dim fileBytes As Byte() = File.ReadAllBytes(attachmentPath)
                ' Base64 output is about four thirds of the file size, so large attachments
                ' enlarge the XML by that ratio.
                Dim base64String As String = Convert.ToBase64String(fileBytes)

                ' Dodaj dodatnu ili zamjensku dokumentaciju
                Dim additionalDocRef = New AdditionalDocumentReference With {
                .ID = Path.GetFileName(attachmentPath)
                }

                ' Kreiraj binarni objekt za dokument, s MIME tipom datoteke
                Dim documentBinary As New EmbeddedDocumentBinaryObject With {
                .Value = base64String,
                .MimeCode = DajMimeType(Path.GetExtension(attachmentPath)),
                .Filename = additionalDocRef.ID
            }
                ' Kreiraj privitak s binarnim objektom
                additionalDocRef.Attachment = New Attachment With {
                 .EmbeddedDocumentBinaryObject = documentBinary
                 }

                ' The list is created lazily, so an invoice without attachments serializes without
                ' AdditionalDocumentReference entries.
                If invoice.AdditionalDocumentReference Is Nothing Then
                    invoice.AdditionalDocumentReference = New List(Of AdditionalDocumentReference)
                End If

                invoice.AdditionalDocumentReference.Add(additionalDocRef)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' EnsureInvoiceExtensions reserves extension 0 for signatures, and the Croatian data goes into
    ''' a newly appended extension. When HRObracunPDVPoNaplati is present, that extension is created
    ''' first and later also receives the tax copies. Otherwise one is created only when an E or O
    ''' subtotal exists. Example: subtotals S and E give HRTaxTotal but no HRLegalMonetaryTotal,
    ''' while a subtotal O gives both.
    ''' </summary>
    Private Sub CopyTaxTotalToHrExtension(strHRObracunPDVPoNaplati As String)
        ' BR-HR-09: When document contains an E or O tax subtotal ensure HRFISK20Data mirrors global tax total
        Dim extensions As UBLExtensions
        Dim targetExtension As UBLExtension


        ' This runs on every invoice, so the signature placeholder is added even when no Croatian
        ' data follows.
        extensions = EnsureInvoiceExtensions()

        ' The value is trimmed before it is stored. A blank value produces no extension here.
        If Not String.IsNullOrEmpty(strHRObracunPDVPoNaplati) AndAlso strHRObracunPDVPoNaplati.Trim().Length > 0 Then
            targetExtension = New UBLExtension
            extensions.UBLExtension.Add(targetExtension)
            If targetExtension.ExtensionContent Is Nothing Then targetExtension.ExtensionContent = New ExtensionContent()
            If targetExtension.ExtensionContent.HRFISK20Data Is Nothing Then targetExtension.ExtensionContent.HRFISK20Data = New HRFISK20DataType()
            targetExtension.ExtensionContent.HRFISK20Data.HRObracunPDVPoNaplati = strHRObracunPDVPoNaplati.Trim()

        End If

        Dim tax As TaxTotal = invoice?.TaxTotal
        If tax Is Nothing OrElse tax.TaxSubtotal Is Nothing OrElse tax.TaxSubtotal.Count = 0 Then
            Return
        End If

        Dim hasExemptOrNotSubjectSubtotal As Boolean = False
        ' Only the presence of E or O matters at this point, so the loop stops at the first match.
        ' Subtotals without a TaxCategory are ignored.
        For Each subtotal In tax.TaxSubtotal
            If subtotal?.TaxCategory IsNot Nothing Then
                If String.Equals(subtotal.TaxCategory.ID, "E", StringComparison.OrdinalIgnoreCase) _
                    OrElse String.Equals(subtotal.TaxCategory.ID, "O", StringComparison.OrdinalIgnoreCase) Then
                    hasExemptOrNotSubjectSubtotal = True
                    Exit For
                End If
            End If
        Next

        If hasExemptOrNotSubjectSubtotal = True Then

            ' targetExtension is still Nothing only when no HRObracunPDVPoNaplati extension was
            ' created above, so the Croatian data always ends up in a single extension.
            If targetExtension Is Nothing Then
                targetExtension = New UBLExtension()
                extensions.UBLExtension.Add(targetExtension)
                If targetExtension.ExtensionContent Is Nothing Then targetExtension.ExtensionContent = New ExtensionContent()
                If targetExtension.ExtensionContent.HRFISK20Data Is Nothing Then targetExtension.ExtensionContent.HRFISK20Data = New HRFISK20DataType()
            End If

            ' The whole global TaxTotal is copied, including its S subtotals, not only the E and O
            ' ones.
            targetExtension.ExtensionContent.HRFISK20Data.HRTaxTotal = MapHRTaxTotal(tax)


            ' Only the first O subtotal is used for the out-of-scope amount. Further O subtotals
            ' are not added to it.
            Dim outOfScopeSubtotal As TaxSubtotal = Nothing
            For Each subtotal In tax.TaxSubtotal
                If subtotal IsNot Nothing AndAlso
                        subtotal.TaxCategory IsNot Nothing AndAlso
                        String.Equals(subtotal.TaxCategory.ID, "O", StringComparison.OrdinalIgnoreCase) Then
                    outOfScopeSubtotal = subtotal
                    Exit For
                End If
            Next

            If outOfScopeSubtotal IsNot Nothing Then
                ' The invoice currency is passed so that the out-of-scope amount carries a
                ' currency even when the subtotal's own currencyID is empty.
                Dim hrLegalTotal As HRMonetaryTotalType = MapHRLegalMonetaryTotal(invoice.LegalMonetaryTotal, outOfScopeSubtotal, invoice.DocumentCurrencyCode)
                If hrLegalTotal IsNot Nothing Then
                    targetExtension.ExtensionContent.HRFISK20Data.HRLegalMonetaryTotal = hrLegalTotal

                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Splits the tax-exclusive total into a VAT-relevant part and an out-of-scope part. For
    ''' example, TaxExclusiveAmount 1000.00 with an O taxable amount of 200.00 gives
    ''' TaxExclusiveAmount 800.00 and OutOfScopeOfVATAmount 200.00. Both inputs are cloned, so the
    ''' invoice's own LegalMonetaryTotal keeps 1000.00.
    ''' </summary>
    Private Function MapHRLegalMonetaryTotal(legalTotal As LegalMonetaryTotal, outOfScopeSubtotal As TaxSubtotal, currencyCode As String) As HRMonetaryTotalType
        If legalTotal Is Nothing AndAlso outOfScopeSubtotal Is Nothing Then
            Return Nothing
        End If

        ' When no currency is given, the code falls back to the tax-exclusive amount's currency,
        ' then to the subtotal's, and finally to "EUR".
        Dim resolvedCurrency As String = currencyCode
        If String.IsNullOrWhiteSpace(resolvedCurrency) Then
            If legalTotal IsNot Nothing AndAlso legalTotal.TaxExclusiveAmount IsNot Nothing Then
                resolvedCurrency = legalTotal.TaxExclusiveAmount.currencyID
            ElseIf outOfScopeSubtotal IsNot Nothing AndAlso outOfScopeSubtotal.TaxableAmount IsNot Nothing Then
                resolvedCurrency = outOfScopeSubtotal.TaxableAmount.currencyID
            Else
                resolvedCurrency = "EUR"
            End If
        End If

        Dim outOfScopeAmount As Amount = Nothing
        If outOfScopeSubtotal IsNot Nothing Then
            outOfScopeAmount = CloneAmount(outOfScopeSubtotal.TaxableAmount)
        End If

        If outOfScopeAmount Is Nothing Then
            outOfScopeAmount = New Amount With {
            .currencyID = resolvedCurrency,
            .Value = 0D
        }
        End If

        Dim taxExclusiveAmount As Amount = Nothing
        If legalTotal IsNot Nothing Then
            taxExclusiveAmount = CloneAmount(legalTotal.TaxExclusiveAmount)
        End If

        If taxExclusiveAmount Is Nothing Then
            taxExclusiveAmount = New Amount With {
            .currencyID = resolvedCurrency,
            .Value = 0D
        }
        Else
            With taxExclusiveAmount
                ' Subtracting from the clone leaves invoice.LegalMonetaryTotal untouched. When
                ' there is no out-of-scope amount, zero is subtracted.
                .Value -= outOfScopeAmount.Value
            End With
        End If

        Return New HRMonetaryTotalType With {
        .TaxExclusiveAmount = taxExclusiveAmount,
        .OutOfScopeOfVATAmount = New OutOfScopeOfVATAmountType With {
            .CurrencyID = resolvedCurrency,
            .Value = outOfScopeAmount.Value
        }
    }
    End Function

#Region "UBL EXTENSIONS"

    ''' <summary>
    ''' Makes sure the invoice has at least one UBLExtension and sets a new UBLDocumentSignatures on
    ''' the first one, replacing any signature object already there. Other extensions are left as
    ''' they are.
    ''' </summary>
    Private Function EnsureInvoiceExtensions() As UBLExtensions
        If invoice.UBLExtensions Is Nothing Then
            invoice.UBLExtensions = New UBLExtensions()
        End If
        If invoice.UBLExtensions.UBLExtension Is Nothing OrElse invoice.UBLExtensions.UBLExtension.Count = 0 Then
            invoice.UBLExtensions.UBLExtension = New List(Of UBLExtension) From {
            New UBLExtension()
        }
        End If
        invoice.UBLExtensions.UBLExtension(0).ExtensionContent.UBLDocumentSignatures = New UBLDocumentSignatures()
        Return invoice.UBLExtensions
    End Function

    ''' <summary>
    ''' Builds the Croatian copy of a TaxTotal with cloned amounts. HRTaxSubtotal stays unset when
    ''' the source has no subtotals or when every subtotal is Nothing.
    ''' </summary>
    Private Shared Function MapHRTaxTotal(source As TaxTotal) As HRTaxTotalType
        Dim target As New HRTaxTotalType With {
            .TaxAmount = CloneAmount(source.TaxAmount)
        }

        If source.TaxSubtotal IsNot Nothing AndAlso source.TaxSubtotal.Count > 0 Then
            Dim subtotals As New List(Of HRTaxSubtotalType)
            For Each subtotal In source.TaxSubtotal
                Dim clonedSubtotal As HRTaxSubtotalType = MapHRTaxSubtotal(subtotal)
                If clonedSubtotal IsNot Nothing Then
                    subtotals.Add(clonedSubtotal)
                End If
            Next
            If subtotals.Count > 0 Then
                target.HRTaxSubtotal = subtotals.ToArray()
            End If
        End If

        Return target
    End Function

    Private Shared Function MapHRTaxSubtotal(source As TaxSubtotal) As HRTaxSubtotalType
        If source Is Nothing Then
            Return Nothing
        End If

        Return New HRTaxSubtotalType With {
            .TaxableAmount = CloneAmount(source.TaxableAmount),
            .TaxAmount = CloneAmount(source.TaxAmount),
            .HRTaxCategory = MapHRTaxCategory(source.TaxCategory)
        }
    End Function

    Private Shared Function MapHRTaxCategory(source As TaxCategory) As HRTaxCategoryType
        If source Is Nothing Then
            Return Nothing
        End If

        ' A category without Percent, such as O, gets Percent 0 in the Croatian copy, although the
        ' standard TaxCategory omits the element.
        Return New HRTaxCategoryType With {
            .ID = source.ID,
            .Name = source.Name,
            .Percent = If(source.Percent.HasValue, source.Percent.Value, 0D),
            .TaxExemptionReasonCode = source.TaxExemptionReasonCode,
            .TaxExemptionReason = source.TaxExemptionReason,
            .HRTaxScheme = MapHRTaxScheme(source.TaxScheme)
        }
    End Function

    Private Shared Function MapHRTaxScheme(source As TaxScheme) As HRTaxSchemeType
        If source Is Nothing Then
            Return Nothing
        End If

        Return New HRTaxSchemeType With {
            .ID = source.ID
        }
    End Function

    ''' <summary>
    ''' Returns a fresh Amount, so changes made to the copy, such as the subtraction in
    ''' MapHRLegalMonetaryTotal, do not reach the source.
    ''' </summary>
    Private Shared Function CloneAmount(source As Amount) As Amount
        If source Is Nothing Then
            Return Nothing
        End If

        Return New Amount With {
            .currencyID = source.currencyID,
            .Value = source.Value
        }
    End Function


    ''' <summary>
    ''' Clears CompanyID on both parties when the header or any item row has category O. This can
    ''' also apply to a mixed invoice, which validation would already have rejected.
    ''' </summary>
    Private Sub ApplyVatIdentifierRuleIfNeeded()
        If Not ShouldOmitVatIdentifiers() Then
            Return
        End If

        ' PartyTaxScheme is Nothing when jeOslobodjenPDV made the party builders omit it. The
        ' NullReferenceException is caught so the customer side is still processed.
        Try
            invoice.AccountingSupplierParty.Party.PartyTaxScheme.CompanyID = Nothing
        Catch ex As NullReferenceException

        End Try

        Try
            invoice.AccountingCustomerParty.Party.PartyTaxScheme.CompanyID = Nothing
        Catch ex As NullReferenceException

        End Try
    End Sub


    ''' <summary>
    ''' The header row is checked first, then every item row. The first match returns True; an
    ''' absent item array with a non-matching header returns False.
    ''' </summary>
    Private Function ShouldOmitVatIdentifiers() As Boolean
        If HasNotSubjectCategory(mRedakRacun) Then
            Return True
        End If

        If mRedoviArtikli Is Nothing Then
            Return False
        End If

        For Each art As DataRow In mRedoviArtikli
            If HasNotSubjectCategory(art) Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' CategoryName takes precedence over CategoryID. Example: CategoryName "O" returns True;
    ''' CategoryName empty with CategoryID " o " is trimmed and compared case-insensitively, so it
    ''' also returns True. CategoryName "S" with CategoryID "O" returns False because the ID is
    ''' never looked at.
    ''' </summary>
    Private Shared Function HasNotSubjectCategory(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing Then Return False

        Dim categoryValue As String = Nothing

        If row.Table.Columns.Contains("CategoryName") Then
            Dim val = row("CategoryName")
            If val IsNot Nothing AndAlso Not Object.Equals(val, DBNull.Value) Then
                categoryValue = val.ToString().Trim()
            End If
        End If

        If String.IsNullOrEmpty(categoryValue) AndAlso row.Table.Columns.Contains("CategoryID") Then
            Dim val = row("CategoryID")
            If val IsNot Nothing AndAlso Not Object.Equals(val, DBNull.Value) Then
                categoryValue = val.ToString().Trim()
            End If
        End If

        If String.IsNullOrEmpty(categoryValue) Then Return False

        Return String.Equals(categoryValue, "O", StringComparison.OrdinalIgnoreCase)
    End Function


#End Region

    ''' <summary>
    ''' Writes an OutgoingInvoicesData object straight to filePath with Encoding.UTF8. It uses its
    ''' own namespace set, whose hrextac URN differs from the one in ExportToXml, so the two outputs
    ''' are not interchangeable.
    ''' </summary>
    Private Sub SerializeMojERacunToXml(OutgoingInvoicesData As OutgoingInvoicesData, filePath As String)
        Dim serializer As New XmlSerializer(GetType(OutgoingInvoicesData))
        Dim namespaces As New XmlSerializerNamespaces()
        namespaces.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        namespaces.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        namespaces.Add("", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        namespaces.Add("cct", "urn:un:unece:uncefact:data:specification:CoreComponentTypeSchemaModule:2")
        namespaces.Add("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        namespaces.Add("hrextac", "urn:hzn.hr:schema:xsd:HRExtensionAggregateComponents-1")
        namespaces.Add("p3", "urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")
        namespaces.Add("sac", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")
        namespaces.Add("sig", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")

        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = "  "
        settings.Encoding = Encoding.UTF8

        Using writer = XmlWriter.Create(filePath, settings)
            serializer.Serialize(writer, OutgoingInvoicesData, namespaces)
        End Using
    End Sub
#Region "CreateHrFiskIzdavateljPrimatelj"
    ''' <summary>
    ''' Loads references, profile, type code and the HR VAT-on-payment value for the document
    ''' identified by IDDokument and mVrstaDokument. Each reference is set only when present, so
    ''' absent ones are left out of the XML. It returns False with ErrorMessage set when the lookup
    ''' throws.
    ''' </summary>
    Private Function CreateInvoiceReference(ByRef HRObracunPDVPoNaplati As String) As Boolean
        Dim ok As Boolean = True
        Try
            ' Any failure here is recorded in ErrorMessage, and CreateHRUBLInvoice stops the export
            ' with it.
            Dim Ekstenzija As New ERacunEkstenzija(kOpcijeLokalno.ConnectionString, mVrstaDokument, CInt(mRedakRacun("IDDokument")), Nothing)
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaProjekt) Then invoice.ProjectReference = New ProjectReference With {.ID = Ekstenzija.ReferencaProjekt}
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaNarudzbenica) Then invoice.OrderReference = New OrderReference With {.ID = Ekstenzija.ReferencaNarudzbenica}
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaKupac) Then invoice.BuyerReference = Ekstenzija.ReferencaKupac
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaOtpremnica) Then invoice.DespatchDocumentReference = New DespatchDocumentReference With {.ID = Ekstenzija.ReferencaOtpremnica}
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaUgovor) Then invoice.ContractDocumentReference = New ContractDocumentReference With {.ID = Ekstenzija.ReferencaUgovor}
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaPonuda) Then invoice.OriginatorDocumentReference = New OriginatorDocumentReference With {.ID = Ekstenzija.ReferencaPonuda}
            If Not String.IsNullOrEmpty(Ekstenzija.ReferencaPrimka) Then invoice.ReceiptDocumentReference = New ReceiptDocumentReference With {.ID = Ekstenzija.ReferencaPrimka}
            ' An empty ProfileID falls back to "P1".
            If String.IsNullOrEmpty(Ekstenzija.ProfileID) Then invoice.ProfileID = "P1" Else invoice.ProfileID = Ekstenzija.ProfileID
            ' An InvoiceTypeCode of 0 is treated as unset and replaced by "380".
            If Ekstenzija.InvoiceTypeCode <> 0 Then invoice.InvoiceTypeCode = Ekstenzija.InvoiceTypeCode.ToString Else invoice.InvoiceTypeCode = "380"
            ' This is returned through ByRef. It stays Nothing if the model holds none, and in
            ' that case no HRObracunPDVPoNaplati extension is written.
            HRObracunPDVPoNaplati = Ekstenzija.HRObracunPDVPoNaplati?.ToString()
        Catch ex As Exception
            ErrorMessage = $"Greška pri dohvaćanju dodatnih podataka: {ex.Message}"
            ok = False

        End Try
        Return ok
    End Function


    ''' <summary>
    ''' Builds the seller party from the kOpcijeTvrtka values. The OIB is used in three forms:
    ''' without a letter prefix for EndpointID and PartyIdentification, and with an "HR" prefix for
    ''' PartyTaxScheme.CompanyID.
    ''' </summary>
    Private Function CreateSupplierParty() As AccountingSupplierParty

        Dim supplierParty As New AccountingSupplierParty()
        Dim ispravanOIB As String = kOpcijeTvrtka.OIB.Trim()
        ' Only a leading pair of letters is removed. For example, "HR12345678901" becomes
        ' "12345678901", while "12345678901" and a single-character value stay as they are.
        If ispravanOIB.Length >= 2 AndAlso Char.IsLetter(ispravanOIB(0)) AndAlso Char.IsLetter(ispravanOIB(1)) Then
            ispravanOIB = ispravanOIB.Substring(2)
        End If
        ' SchemeID 9934 is written as a fixed value together with the prefix-free OIB.
        ' PartyIdentification below repeats it as "9934:" followed by the OIB.
        supplierParty.Party.EndpointID = New EndpointID With {.SchemeID = "9934", .Value = ispravanOIB}

        Dim nazivUlice As String = String.Empty
        Dim kbr As String = String.Empty
        ' With an explicit AdresaKBR the whole Adresa is used as the street. Otherwise both parts
        ' come from DajAdresaSubstring, and the street is trimmed if it still ends with the
        ' number.
        If kOpcijeTvrtka.AdresaKBR.Length > 0 Then
            kbr = kOpcijeTvrtka.AdresaKBR
            nazivUlice = kOpcijeTvrtka.Adresa
        Else
            nazivUlice = DajAdresaSubstring(kOpcijeTvrtka.Adresa, True)
            kbr = DajAdresaSubstring(kOpcijeTvrtka.Adresa, False)
            If kbr.Length > 0 Then
                Dim ulicaTrimmed As String = nazivUlice.TrimEnd()

                If ulicaTrimmed.EndsWith(kbr, StringComparison.OrdinalIgnoreCase) Then
                    Dim indeksKbr As Integer = ulicaTrimmed.Length - kbr.Length

                    ' The number is cut off only when it stands alone. For "Ulica 12" with number
                    ' "12", indeksKbr is 6, the character before it is a space, and the street
                    ' becomes "Ulica". For "Ulica 112" with number "12", the preceding character
                    ' is "1", so nothing is cut.
                    If indeksKbr = 0 OrElse Char.IsWhiteSpace(ulicaTrimmed(indeksKbr - 1)) OrElse ulicaTrimmed(indeksKbr - 1) = ","c OrElse ulicaTrimmed(indeksKbr - 1) = "-"c Then
                        nazivUlice = ulicaTrimmed.Substring(0, indeksKbr).TrimEnd(" "c, ","c, "-"c)
                    End If
                End If
            End If
        End If


        supplierParty.Party.PartyName = New PartyName With {.Name = kOpcijeTvrtka.NazivTvrtke}
        supplierParty.Party.PartyIdentification = New PartyIdentification() With {.ID = "9934:" & ispravanOIB}
        ' At this point the OIB has no letter prefix, so "HR" is always added when it has at least
        ' two characters. For example, "12345678901" becomes "HR12345678901" for CompanyID.
        If ispravanOIB.Length >= 2 Then
            If Not Char.IsLetter(ispravanOIB(0)) OrElse Not Char.IsLetter(ispravanOIB(1)) Then
                ispravanOIB = "HR" & ispravanOIB
            End If
        End If
        ' PartyTaxScheme is omitted entirely when every line is category O; its TaxScheme ID comes
        ' from eRacuniTaxSchemeId.
        If Not jeOslobodjenPDV Then supplierParty.Party.PartyTaxScheme = New PartyTaxScheme With {.CompanyID = ispravanOIB, .TaxScheme = New TaxScheme() With {.ID = kOpcijeTvrtka.eRacuniTaxSchemeId}}
        supplierParty.Party.PartyLegalEntity = New PartyLegalEntity() With {.RegistrationName = kOpcijeTvrtka.NazivTvrtke}
        If kOpcijeTvrtka.eRacuniCompanyLegalForm.Length > 0 Then supplierParty.Party.PartyLegalEntity.CompanyLegalForm = kOpcijeTvrtka.eRacuniCompanyLegalForm
        supplierParty.Party.PostalAddress = New PostalAddress With {
            .StreetName = nazivUlice,
            .BuildingNumber = kbr,
            .CityName = kOpcijeTvrtka.Sjediste,
            .PostalZone = kOpcijeTvrtka.Posta,
            .Country = New Country() With {.IdentificationCode = kOpcijeTvrtka.eRacuniCountryCode},
            .AddressLine = New AddressLine With {.Line = kOpcijeTvrtka.DajPunuAdresu() & ", " & kOpcijeTvrtka.Posta & " " & kOpcijeTvrtka.Sjediste}
   }
        ' A Contact element is created only when there is a name or an e-mail, and each of the two
        ' is filled only when non-empty.
        If kOpcijeTvrtka.Mail.Length > 0 Or kOpcijeTvrtka.OdgovornaOsoba.Length > 0 Then
            supplierParty.Party.Contact = New Contact()
            If kOpcijeTvrtka.OdgovornaOsoba.Length > 0 Then supplierParty.Party.Contact.Name = kOpcijeTvrtka.OdgovornaOsoba
            If kOpcijeTvrtka.Mail.Length > 0 Then supplierParty.Party.Contact.ElectronicMail = kOpcijeTvrtka.Mail
        End If
        Return supplierParty
    End Function

    ''' <summary>
    ''' Mirrors CreateSupplierParty for the buyer, taking every value from the header row. The
    ''' TaxScheme ID is fixed to "VAT", and the country code is the company's eRacuniCountryCode,
    ''' not a value from the row.
    ''' </summary>
    Private Function CreateCustomerParty() As AccountingCustomerParty
        Dim customerParty As New AccountingCustomerParty()

        Dim streetName As String = String.Empty
        Dim buildingNumber As String = String.Empty
        ' Unlike the supplier, the buyer has no separate building-number field, so both parts
        ' always come from DajAdresaSubstring.
        streetName = DajAdresaSubstring(mRedakRacun("ADRESA_PRIMATELJ").ToString(), True)
        buildingNumber = DajAdresaSubstring(mRedakRacun("ADRESA_PRIMATELJ").ToString(), False)

        If buildingNumber.Length > 0 Then
            Dim ulicaTrimmed As String = streetName.TrimEnd()

            If ulicaTrimmed.EndsWith(buildingNumber, StringComparison.OrdinalIgnoreCase) Then
                Dim indeksKbr As Integer = ulicaTrimmed.Length - buildingNumber.Length

                If indeksKbr = 0 OrElse Char.IsWhiteSpace(ulicaTrimmed(indeksKbr - 1)) OrElse ulicaTrimmed(indeksKbr - 1) = ","c OrElse ulicaTrimmed(indeksKbr - 1) = "-"c Then
                    streetName = ulicaTrimmed.Substring(0, indeksKbr).TrimEnd(" "c, ","c, "-"c)
                End If
            End If
        End If

        customerParty.Party.PartyName = New PartyName With {.Name = mRedakRacun("NAZIV_PRIMATELJ").ToString()}
        Dim ispravanOIB As String = mRedakRacun("OIB_PRIMATELJ").ToString().Trim()
        If ispravanOIB.Length >= 2 Then
            If Char.IsLetter(ispravanOIB(0)) AndAlso Char.IsLetter(ispravanOIB(1)) Then
                ispravanOIB = ispravanOIB.Substring(2)
            End If
        End If

        customerParty.Party.EndpointID = New EndpointID() With {.SchemeID = "9934", .Value = ispravanOIB}

        customerParty.Party.PartyIdentification = New PartyIdentification()
        ' A numeric SifraFina is appended after "::HR99:". For example, OIB 12345678901 with
        ' SifraFina 42 gives "9934:12345678901::HR99:42". A non-numeric value is ignored and only
        ' "9934:" plus the OIB is written.
        If mRedakRacun("SifraFina").ToString().Length > 0 AndAlso
           IsNumeric(mRedakRacun("SifraFina").ToString()) Then
            customerParty.Party.PartyIdentification.ID = "9934:" & ispravanOIB & "::HR99:" & mRedakRacun("SifraFina").ToString()
        Else
            customerParty.Party.PartyIdentification.ID = "9934:" & ispravanOIB
        End If
        If ispravanOIB.Length >= 2 Then
            If Not Char.IsLetter(ispravanOIB(0)) OrElse Not Char.IsLetter(ispravanOIB(1)) Then
                ispravanOIB = "HR" & ispravanOIB
            End If
        End If
        customerParty.Party.PartyLegalEntity = New PartyLegalEntity() With {.RegistrationName = mRedakRacun("NAZIV_PRIMATELJ").ToString()}
        If Not jeOslobodjenPDV Then customerParty.Party.PartyTaxScheme = New PartyTaxScheme() With {.CompanyID = ispravanOIB, .TaxScheme = New TaxScheme() With {.ID = "VAT"}}

        customerParty.Party.PostalAddress = New PostalAddress With {
            .StreetName = streetName,
            .BuildingNumber = buildingNumber,
            .CityName = mRedakRacun("SJEDISTE_PRIMATELJ").ToString(),
            .PostalZone = mRedakRacun("POSTA_PRIMATELJ").ToString(),
            .Country = New Country() With {.IdentificationCode = kOpcijeTvrtka.eRacuniCountryCode},
            .AddressLine = New AddressLine With {.Line = mRedakRacun("ADRESA_PRIMATELJ").ToString() & ", " & mRedakRacun("POSTA_PRIMATELJ").ToString & ", " & mRedakRacun("SJEDISTE_PRIMATELJ").ToString}
        }

        ' When KONTAKT_PRIMATELJ is empty, the buyer's name is used as the contact name, so the
        ' Contact element always has a name.
        customerParty.Party.Contact = New Contact() With {
            .Name = If(mRedakRacun("KONTAKT_PRIMATELJ").ToString().Length > 0, mRedakRacun("KONTAKT_PRIMATELJ").ToString(), mRedakRacun("NAZIV_PRIMATELJ").ToString())
        }

        If mRedakRacun("MAIL_PRIMATELJ").ToString().Length > 0 Then
            customerParty.Party.Contact.ElectronicMail = CStr(mRedakRacun("MAIL_PRIMATELJ"))
        End If
        Return customerParty
    End Function
#End Region


    ''' <summary>
    ''' DeliveryParty always carries the buyer's name. The date and time are set only when they can
    ''' be parsed, and DeliveryLocation only when DeliveryID is non-blank.
    ''' </summary>
    Private Function CreateInvoiceDelivery() As Delivery
        Dim dostava As New Delivery()
        Dim actualDeliveryDate As String = FormatDate(mRedakRacun("DATUM_OTPREME"))
        ' The delivery time is the invoice time, while the date comes from DATUM_OTPREME, so both
        ' can end up being written with different sources.
        Dim actualDeliveryTime As String = FormatTime(mRedakRacun("VRIJEME_RACUNA"))
        If Not String.IsNullOrEmpty(actualDeliveryDate) Then dostava.ActualDeliveryDate = actualDeliveryDate
        If Not String.IsNullOrEmpty(actualDeliveryTime) Then dostava.ActualDeliveryTime = actualDeliveryTime
        Dim dostavaParty As New DeliveryParty With {
        .PartyName = New PartyName() With {.Name = mRedakRacun("NAZIV_PRIMATELJ").ToString()}
        }
        Dim deliveryLocationId As String = mRedakRacun("DeliveryID").ToString().Trim()
        If deliveryLocationId.Length > 0 Then
            dostava.DeliveryLocation = New DeliveryLocation() With {.ID = deliveryLocationId}
        End If
        dostava.DeliveryParty = dostavaParty
        Return dostava
    End Function

    ''' <summary>
    ''' Returns Nothing when no IBAN is configured. Otherwise the payment code comes from an
    ''' optional PaymentMeansCode column and falls back to "30" when the column is absent, DBNull or
    ''' blank.
    ''' </summary>
    Private Function CreatePaymentMeans(mRedakRacun As DataRow) As PaymentMeans
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.IBAN) Then Return Nothing

        Dim placanje As New PaymentMeans
        Dim paymentMeansCode As String = String.Empty
        If mRedakRacun.Table.Columns.Contains("PaymentMeansCode") AndAlso Not IsDBNull(mRedakRacun("PaymentMeansCode")) Then
            paymentMeansCode = mRedakRacun("PaymentMeansCode").ToString()
        End If

        If String.IsNullOrWhiteSpace(paymentMeansCode) Then paymentMeansCode = "30"

        placanje.PaymentMeansCode = paymentMeansCode

        Dim pozivNaBroj As String = mRedakRacun("POZIV_NA_BROJ").ToString().Trim()
        Dim model As String = mRedakRacun("MODEL").ToString().Trim()
        ' Every "hr" and "HR" is removed before one "HR" is put in front. For example, MODEL
        ' "hr01" with POZIV_NA_BROJ "123-45" gives "HR01 123-45", while an empty MODEL gives
        ' "HR99" followed by the reference number if there is one.
        If model.Length > 0 Then model = "HR" & model.Replace("hr", String.Empty).Replace("HR", String.Empty).Trim() Else model = "HR99"
        If pozivNaBroj.Length > 0 Then model = model & " " & pozivNaBroj
        ' The model always starts with "HR" by this point, so PaymentID is always set.
        If model.Length > 0 Then placanje.PaymentID = model
        If Not String.IsNullOrEmpty(kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja) Then placanje.InstructionNote = kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja
        ' Spaces are removed, so an IBAN stored as "HR12 3456 ..." is written as one unbroken
        ' string.
        placanje.PayeeFinancialAccount = New PayeeFinancialAccount With {
        .ID = kOpcijeTvrtka.IBAN.Replace(" ", String.Empty) ' BR-6 IBAN must be valid
    }

        Return placanje
    End Function

    ''' <summary>
    ''' Turns the per-tax discount sums that CreateInvoiceLines collected into document-level
    ''' AllowanceCharge entries, one per tax row of this document. It always returns True, and
    ''' CreateHRUBLInvoice ignores the result.
    ''' </summary>
    Private Function CreateAllowanceCharge() As Boolean
        Dim ok As Boolean = True
        ' U slučaju da imamo popuste na razini dokumenta
        ' Dohvati sve porezne kategorije i izračunaj AllowanceCharge na osnovu stope

        Dim redoviPopusti() As DataRow = mTablicaInvoicePopusti.Select("IDDokument = " & mRedakRacun("IDDokument").ToString)
        If redoviPopusti.Length = 0 Then Return ok 'Nema popusta 

        If invoice.AllowanceCharge Is Nothing Then
            invoice.AllowanceCharge = New List(Of AllowanceCharge)
        End If

        For i As Integer = 0 To redoviPopusti.Length - 1
            ' TryCast yields Nothing if the stored object is not a TaxCategory, and
            ' CloneTaxCategory then leaves the allowance without a category.
            Dim popustKategorija As TaxCategory = TryCast(redoviPopusti(i)("TaxCategory"), TaxCategory)

            Dim popust As New AllowanceCharge
            popust.ChargeIndicator = "false"
            popust.AllowanceChargeReason = "Popust"

            popust.Amount = New Amount() With {
                .currencyID = mRedakRacun("VALUTA").ToString(),
                .Value = CDec(redoviPopusti(i)("Iznos"))
            }
            popust.TaxCategory = CloneTaxCategory(popustKategorija)
            invoice.AllowanceCharge.Add(popust)
        Next

        Return ok

    End Function

    ''' <summary>
    ''' Builds one InvoiceLine per item row in array order, converting amounts with CDec and
    ''' rounding them to FakturaCijenaDecimala places using the ZaokruzivanjeDecimala midpoint mode.
    ''' For example, with 2 places 12.345 becomes 12.35 under AwayFromZero and 12.34 under ToEven.
    ''' Line discounts are also summed into mTablicaInvoicePopusti per document and TBP.
    ''' </summary>
    Private Function CreateInvoiceLines() As List(Of InvoiceLine)
        Dim invoiceLines As New List(Of InvoiceLine)()
        ' Discounts summed by an earlier export are dropped, so each export sums its own lines once.
        mTablicaInvoicePopusti.Clear()
        Dim currency As String
        currency = mRedakRacun("VALUTA").ToString()

        ' The array is indexed without a Nothing check; validation has already rejected an empty
        ' or absent item list.
        For index As Integer = 0 To mRedoviArtikli.Length - 1
            Dim artikl As DataRow = mRedoviArtikli(index)

            Dim stavkaRacuna As New InvoiceLine With {
            .ID = artikl("RBR").ToString(), ' BR-21
            .InvoicedQuantity = New InvoicedQuantity With {
                .UnitCode = artikl("unitCode").ToString(),
                .Value = CDec(artikl("InvoicedQuantity"))
            },
            .LineExtensionAmount = New Amount() With {
                .currencyID = currency,
                .Value = Math.Round(CDec(artikl("LineExtensionAmount")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
            },
            .Item = New Item With {
                .Name = artikl("Naziv").ToString()
            },
            .Price = New Price With {
                .PriceAmount = New Amount() With {
                    .currencyID = currency,
                    .Value = Math.Round(CDec(artikl("Cijena")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
                },
                .BaseQuantity = New InvoicedQuantity With {
                    .UnitCode = artikl("unitCode").ToString(),
                    .Value = 1D ' BT-149 - Osnovna količina na cijeni stavke
                }
                }
            } ' BR-43, BR-CL-23

            ' Set Item properties
            If artikl("KPD2025").ToString().Length > 0 Then

                ' Leading letters are stripped before the classification code is written. For
                ' example, "AB12.34" gives "12.34". A code made only of letters, such as "ABC",
                ' becomes empty, and no CommodityClassification is added.
                Dim kpd As String = artikl("KPD2025").ToString().Trim()
                If kpd.Length > 0 AndAlso Char.IsLetter(kpd(0)) Then
                    Dim i As Integer = 0
                    While i < kpd.Length AndAlso Char.IsLetter(kpd(i))
                        i += 1
                    End While
                    kpd = If(i < kpd.Length, kpd.Substring(i), String.Empty)
                End If

                If kpd.Length > 0 Then
                    stavkaRacuna.Item.CommodityClassification = New CommodityClassification With {
                    .ItemClassificationCode = New ItemClassificationCode With {
                    .ListID = "CG", ' BT-158
                    .Value = kpd
                    }
                    }
                End If
            End If

            ' Set TaxCategory properties
            Dim taxCategoryID As String = artikl("CategoryID").ToString()

            Dim stavkaKategorija As New TaxCategory With {
            .ID = taxCategoryID,
            .Name = artikl("CategoryName").ToString(),
            .TaxScheme = New TaxScheme With {
                .ID = artikl("SchemeName").ToString()
                }
            }
            ' Percent is omitted only for the exact, upper-case ID "O". Any other ID, including
            ' lower-case "o", requires a numeric POREZ_STOPA or CDec throws.
            If taxCategoryID <> "O" Then stavkaKategorija.Percent = CDec(artikl("POREZ_STOPA"))

            If (artikl("XMLReason").ToString().Length > 0) Then stavkaKategorija.TaxExemptionReason = artikl("XMLReason").ToString()
            stavkaRacuna.Item.ClassifiedTaxCategory = stavkaKategorija



            ' Set TaxTotal
            stavkaRacuna.TaxTotal = New TaxTotal With {
            .TaxAmount = New Amount() With {
                .currencyID = currency,
                .Value = Math.Round(CDec(artikl("TaxAmount")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
                },
                .TaxSubtotal = New List(Of TaxSubtotal)()
            }
            ' The subtotal references the same TaxCategory object as the item's
            ' ClassifiedTaxCategory, so changing one changes both.
            Dim stavkaSubtotal As New TaxSubtotal With {
                    .TaxAmount = New Amount() With {
                        .currencyID = currency,
                        .Value = Math.Round(CDec(artikl("TaxAmount")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
                    },
                    .TaxCategory = stavkaKategorija
                }
            ' Category "B" lines get no TaxableAmount in their subtotal; every other category
            ' needs a numeric TaxableAmount.
            If artikl("CategoryID").ToString() <> "B" Then
                stavkaSubtotal.TaxableAmount = New Amount() With {
                .currencyID = currency,
                .Value = Math.Round(CDec(artikl("TaxableAmount")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
            }
            End If
            stavkaRacuna.TaxTotal.TaxSubtotal.Add(stavkaSubtotal)

            ' A non-empty AllowanceChargeAmount adds a line-level allowance whose base is the
            ' line's LineExtensionAmount. The unrounded amount is also added to the per-tax sum
            ' for the document-level allowances.
            If (artikl("AllowanceChargeAmount").ToString().Length > 0) Then
                Dim stavkaPopust As New AllowanceCharge
                stavkaPopust.ChargeIndicator = "false"
                stavkaPopust.AllowanceChargeReason = "Popust"
                stavkaPopust.Amount = New Amount() With {
                    .currencyID = currency,
                    .Value = Math.Round(CDec(artikl("AllowanceChargeAmount")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
                }
                stavkaPopust.BaseAmount = New Amount() With {
                    .currencyID = currency,
                    .Value = Math.Round(CDec(artikl("LineExtensionAmount")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
                }
                stavkaRacuna.AllowanceCharge = stavkaPopust
                ' TBP serves as the tax key of the discount row. As in CreateAllowanceCharge, the
                ' filter is built by concatenation, so both IDDokument and TBP must be numeric.
                Dim redoviPopusti() As DataRow = mTablicaInvoicePopusti.Select("IDDokument = " & artikl("IDDokument").ToString & " AND IDPorez = " & artikl("TBP").ToString)
                'IDDokument, IDPorez, TaxCategory , Iznos
                If redoviPopusti.Length = 0 Then
                    ' The first discount for a tax stores a clone of the category, so later
                    ' changes to the line's category do not reach it. Later discounts only add to
                    ' Iznos; for example, 10.00 and then 5.00 give 15.00.
                    mTablicaInvoicePopusti.Rows.Add(artikl("IDDokument"), artikl("TBP"), CloneTaxCategory(stavkaKategorija), CDec(artikl("AllowanceChargeAmount")))
                Else
                    redoviPopusti(0)("Iznos") = CDec(redoviPopusti(0)("Iznos")) + CDec(artikl("AllowanceChargeAmount"))
                End If
            End If

            invoiceLines.Add(stavkaRacuna)
        Next

        Return invoiceLines
    End Function


    ''' <summary>
    ''' The document tax amount comes from IZNOS_POREZA and is 0 when the column is empty. Each tax
    ''' row adds one subtotal, and empty amounts there also become 0. Without tax rows the TaxTotal
    ''' has an empty subtotal list.
    ''' </summary>
    Private Function CreateTaxTotal() As TaxTotal
        Dim currency As String
        currency = mRedakRacun("VALUTA").ToString()

        ' Firma možda ne plaća porez
        Dim vrijednostiPorez As Decimal = 0D
        If mRedakRacun("IZNOS_POREZA").ToString().Length > 0 Then
            vrijednostiPorez = Math.Round(CDec(mRedakRacun("IZNOS_POREZA")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
        End If
        Dim ukupniPorez As New TaxTotal With {
        .TaxAmount = New Amount With {
            .currencyID = currency,
            .Value = vrijednostiPorez
        },
        .TaxSubtotal = New List(Of TaxSubtotal)()
    }
        If mRedoviPorezi Is Nothing OrElse mRedoviPorezi.Length = 0 Then
            Return ukupniPorez
        End If

        ' Porezi
        For Each redPorez As DataRow In mRedoviPorezi
            Dim taxableAmount As Decimal = 0D
            If redPorez("OPOREZIV_PROMET").ToString().Length > 0 Then
                taxableAmount = Math.Round(CDec(redPorez("OPOREZIV_PROMET")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
            End If
            Dim taxAmount As Decimal = 0D
            If redPorez("POREZ_UKUPNO").ToString().Length > 0 Then
                taxAmount = Math.Round(CDec(redPorez("POREZ_UKUPNO")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
            End If

            Dim porezSubtotal As New TaxSubtotal With {
            .TaxableAmount = New Amount With {
                .currencyID = currency,
                .Value = taxableAmount
            },
            .TaxAmount = New Amount With {
                .currencyID = currency,
                .Value = taxAmount
            },
            .TaxCategory = CreateTaxCategory(redPorez)
        }

            ukupniPorez.TaxSubtotal.Add(porezSubtotal)
        Next

        Return ukupniPorez
    End Function

    ''' <summary>
    ''' Builds a subtotal category from a tax row. Percent is left out for the exact ID "O" and also
    ''' when POREZ_STOPA is empty. XMLReason and SchemeName are read only when their columns exist.
    ''' </summary>
    Private Function CreateTaxCategory(redPorez As DataRow) As TaxCategory
        Dim taxCategoryID As String = redPorez("CategoryID").ToString()
        Dim kategorija As New TaxCategory With {
        .TaxScheme = New TaxScheme()
    }

        kategorija.ID = taxCategoryID
        kategorija.Name = redPorez("CategoryName").ToString()


        If taxCategoryID <> "O" Then
            If redPorez("POREZ_STOPA").ToString().Length > 0 Then kategorija.Percent = CDec(redPorez("POREZ_STOPA"))
            ' Kada je ID = "O", ne smije se uključiti čvor cbc:Percent
        End If

        Dim xmlReasonCode As String
        If redPorez.Table.Columns.Contains("XMLReason") Then
            xmlReasonCode = redPorez("XMLReason").ToString()
            If xmlReasonCode.Length > 0 Then kategorija.TaxExemptionReason = xmlReasonCode
        End If

        ' Dohvati naziv
        Dim schemeName As String = Nothing
        If redPorez.Table.Columns.Contains("SchemeName") Then schemeName = redPorez("SchemeName").ToString()
        ' When SchemeName is absent or blank, the category ID itself is used as the TaxScheme ID;
        ' for example, category "S" gives scheme "S".
        If String.IsNullOrWhiteSpace(schemeName) Then schemeName = taxCategoryID
        kategorija.TaxScheme.ID = schemeName

        Return kategorija
    End Function

    ''' <summary>
    ''' All totals come straight from the header row, rounded like the line amounts. Nothing is
    ''' recomputed from the lines, so the header values must already agree with them.
    ''' </summary>
    Private Function CreateLegalMonetaryTotal() As LegalMonetaryTotal
        Dim ukupniIznosi As New LegalMonetaryTotal()
        Dim currency As String

        currency = mRedakRacun("VALUTA").ToString()

        ukupniIznosi.LineExtensionAmount = New Amount() With {
            .currencyID = currency,
            .Value = Math.Round(CDec(mRedakRacun("IZNOS_BEZ_POREZA_I_POPUSTA")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
} ' BT-106
        ukupniIznosi.AllowanceTotalAmount = New Amount() With {
            .currencyID = currency,
            .Value = Math.Round(CDec(mRedakRacun("POPUST")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
} ' BT-107
        ukupniIznosi.TaxExclusiveAmount = New Amount() With {
            .currencyID = currency,
            .Value = Math.Round(CDec(mRedakRacun("IZNOS_BEZ_POREZA")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
} ' BT-109
        ukupniIznosi.TaxInclusiveAmount = New Amount() With {
            .currencyID = currency,
            .Value = Math.Round(CDec(mRedakRacun("IZNOS_UKUPNO")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
} ' BT-112
        ' PayableAmount repeats IZNOS_UKUPNO, the same value as TaxInclusiveAmount, so prepaid
        ' amounts are not subtracted here.
        ukupniIznosi.PayableAmount = New Amount() With {
            .currencyID = currency,
            .Value = Math.Round(CDec(mRedakRacun("IZNOS_UKUPNO")), kOpcijeTvrtka.FakturaCijenaDecimala, kOpcijeTvrtka.ZaokruzivanjeDecimala)
} ' BT-115

        Return ukupniIznosi
    End Function

    ' Formatiraj datum u formatu YYYY-MM-DD
    Private Shared Function FormatDate(value As Object) As String
        ' Uses DateTime.TryParse with the current culture and returns Nothing, not an empty
        ' string, for DBNull or unparsable input. Callers test the result with IsNullOrWhiteSpace
        ' or IsNullOrEmpty.
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

        Dim parsedDate As DateTime
        If DateTime.TryParse(value.ToString(), parsedDate) Then
            Return parsedDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        End If

        Return Nothing
    End Function

    ' Formatiraj vrijeme u formatu HH:mm:ss
    Private Shared Function FormatTime(value As Object) As String
        ' The four exact formats are tried first, so "9:05" becomes "09:05:00". A full date-time
        ' text such as a DateTime value's ToString falls through to TryParse, and only its time
        ' part is kept.
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

        Dim parsedTime As DateTime
        Dim rawValue As String = value.ToString().Trim()
        If rawValue.Length = 0 Then Return Nothing

        Dim formats As String() = {"HH:mm:ss", "H:mm:ss", "HH:mm", "H:mm"}
        Dim provider As IFormatProvider = System.Globalization.CultureInfo.InvariantCulture

        If DateTime.TryParseExact(rawValue, formats, provider, Globalization.DateTimeStyles.None, parsedTime) Then
            Return parsedTime.ToString("HH:mm:ss", provider)
        End If

        If DateTime.TryParse(rawValue, parsedTime) Then
            Return parsedTime.ToString("HH:mm:ss", provider)
        End If

        Return Nothing
    End Function

    Private Shared Function ParseTime(value As Object) As DateTime?
        ' Reparses the normalized text, so the returned DateTime has the right time, while its
        ' date part is the current day, following the .NET default for time-only input.
        Dim formatted As String = FormatTime(value)
        If String.IsNullOrEmpty(formatted) Then Return Nothing

        Dim parsed As DateTime
        If DateTime.TryParseExact(formatted, "HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
            Return parsed
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies ID, Percent, reason texts and scheme ID into new objects. Name is not copied, so
    ''' discount categories carry no name.
    ''' </summary>
    Private Shared Function CloneTaxCategory(source As TaxCategory) As TaxCategory
        If source Is Nothing Then Return Nothing

        Dim clone As New TaxCategory With {
        .ID = source.ID,
        .Percent = source.Percent,
        .TaxExemptionReason = source.TaxExemptionReason,
        .TaxExemptionReasonCode = source.TaxExemptionReasonCode
    }

        If source.TaxScheme IsNot Nothing Then
            clone.TaxScheme = New TaxScheme With {.ID = source.TaxScheme.ID}
        End If

        Return clone
    End Function

End Class
