Imports System.Globalization
Imports System.Xml.Serialization

''' <summary>
''' The namespaces of the UBL 2.1 invoice model below.
''' </summary>
Friend Module UblNamespaces
    ''' <summary>
    ''' Leaf values such as IDs, names, codes and amounts go in Cbc and nested aggregates in Cac;
    ''' each XmlElement below names one, and the element is written in exactly that namespace.
    ''' </summary>
    Friend Const Cbc As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    Friend Const Cac As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    ''' <summary>
    ''' Used by the UBLExtensions member of the invoice and by ExtensionContent inside each
    ''' UBLExtension.
    ''' </summary>
    Friend Const Ext As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2"
    ''' <summary>
    ''' In this file, only HRTaxCategoryType.HRTaxScheme uses this namespace; that element's own ID
    ''' still goes in Cbc.
    ''' </summary>
    Friend Const HrExtAc As String = "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1"
End Module

''' <summary>
''' The HR UBL 2.1 Invoice that Exporter builds. Order follows the UBL 2.1 sequence; a member left
''' as Nothing is left out of the XML.
''' </summary>
<XmlRoot("Invoice", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")>
Public Class EURacun
    ''' <summary>
    ''' Every serialized member of this class has an Order from 0 to 25, which fixes the XML
    ''' sequence. XmlSerializer rejects a type where only some members have an Order, so a new
    ''' member needs one too.
    ''' </summary>
    <XmlElement("UBLExtensions", Namespace:=Ext, Order:=0)>
    Public Property UBLExtensions As UBLExtensions
    <XmlElement("ProfileID", Namespace:=Cbc, Order:=1)>
    Public Property ProfileID As String
    <XmlElement("ID", Namespace:=Cbc, Order:=2)>
    Public Property ID As String
    ''' <summary>
    ''' A non-nullable Boolean, so the element is written on every invoice, as true or false.
    ''' </summary>
    <XmlElement("CopyIndicator", Namespace:=Cbc, Order:=3)>
    Public Property CopyIndicator As Boolean
    ''' <summary>
    ''' The dates are kept out of the XML; the String members below write them as yyyy-MM-dd and
    ''' HH:mm:ss in the invariant culture, and an unset one is left out.
    ''' </summary>
    <XmlIgnore>
    Public Property IssueDate As Date
    ''' <summary>
    ''' Nullable, so a missing time can be left out; IssueDate above is not nullable.
    ''' </summary>
    <XmlIgnore>
    Public Property IssueTime As Date?
    <XmlIgnore>
    Public Property DueDate As Date?
    ''' <summary>
    ''' The getter returns a string in every case, so cbc:IssueDate is on every invoice; an
    ''' IssueDate never set is written as 0001-01-01.
    ''' </summary>
    <XmlElement("IssueDate", Namespace:=Cbc, Order:=4)>
    Public Property IssueDateString As String
        Get
            Return IssueDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Get
        Set(value As String)
            ' Runs when XML is read back; a value not exactly in yyyy-MM-dd form throws
            ' FormatException.
            IssueDate = Date.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Set
    End Property
    <XmlElement("IssueTime", Namespace:=Cbc, Order:=5)>
    Public Property IssueTimeString As String
        Get
            ' Returning Nothing makes XmlSerializer skip the element, so an unset IssueTime writes
            ' no cbc:IssueTime; 10:30 is written as 10:30:00.
            Return If(IssueTime.HasValue, IssueTime.Value.ToString("HH:mm:ss", CultureInfo.InvariantCulture), Nothing)
        End Get
        Set(value As String)
            ' A time-only parse takes the current date as its date part; only the time is written
            ' back out, so that date has no effect.
            IssueTime = Date.ParseExact(value, "HH:mm:ss", CultureInfo.InvariantCulture)
        End Set
    End Property
    <XmlElement("DueDate", Namespace:=Cbc, Order:=6)>
    Public Property DueDateString As String
        Get
            ' Same pattern as IssueTime: Nothing omits cbc:DueDate, and a set value is written as
            ' a date only, with no time.
            Return If(DueDate.HasValue, DueDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Nothing)
        End Get
        Set(value As String)
            DueDate = Date.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Set
    End Property
    <XmlElement("InvoiceTypeCode", Namespace:=Cbc, Order:=7)>
    Public Property InvoiceTypeCode As String
    <XmlElement("DocumentCurrencyCode", Namespace:=Cbc, Order:=8)>
    Public Property DocumentCurrencyCode As String
    <XmlElement("BuyerReference", Namespace:=Cbc, Order:=9)>
    Public Property BuyerReference As String
    ''' <summary>
    ''' A reference member left as Nothing writes no element; each of these reference types carries
    ''' only an ID.
    ''' </summary>
    <XmlElement("OrderReference", Namespace:=Cac, Order:=10)>
    Public Property OrderReference As OrderReference
    <XmlElement("DespatchDocumentReference", Namespace:=Cac, Order:=11)>
    Public Property DespatchDocumentReference As DespatchDocumentReference
    <XmlElement("ReceiptDocumentReference", Namespace:=Cac, Order:=12)>
    Public Property ReceiptDocumentReference As ReceiptDocumentReference
    <XmlElement("OriginatorDocumentReference", Namespace:=Cac, Order:=13)>
    Public Property OriginatorDocumentReference As OriginatorDocumentReference
    <XmlElement("ContractDocumentReference", Namespace:=Cac, Order:=14)>
    Public Property ContractDocumentReference As ContractDocumentReference
    <XmlElement("AdditionalDocumentReference", Namespace:=Cac, Order:=15)>
    Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
    <XmlElement("ProjectReference", Namespace:=Cac, Order:=16)>
    Public Property ProjectReference As ProjectReference
    <XmlElement("AccountingSupplierParty", Namespace:=Cac, Order:=17)>
    Public Property AccountingSupplierParty As AccountingSupplierParty
    <XmlElement("AccountingCustomerParty", Namespace:=Cac, Order:=18)>
    Public Property AccountingCustomerParty As AccountingCustomerParty
    <XmlElement("Delivery", Namespace:=Cac, Order:=19)>
    Public Property Delivery As Delivery
    <XmlElement("PaymentMeans", Namespace:=Cac, Order:=20)>
    Public Property PaymentMeans As PaymentMeans
    <XmlElement("PaymentTerms", Namespace:=Cac, Order:=21)>
    Public Property PaymentTerms As PaymentTerms
    ''' <summary>
    ''' Header-level allowances and charges repeat like AdditionalDocumentReference; a line's
    ''' AllowanceCharge is a single object instead.
    ''' </summary>
    <XmlElement("AllowanceCharge", Namespace:=Cac, Order:=22)>
    Public Property AllowanceCharge As List(Of AllowanceCharge)
    <XmlElement("TaxTotal", Namespace:=Cac, Order:=23)>
    Public Property TaxTotal As TaxTotal
    <XmlElement("LegalMonetaryTotal", Namespace:=Cac, Order:=24)>
    Public Property LegalMonetaryTotal As LegalMonetaryTotal
    ''' <summary>
    ''' Each item becomes a repeated cac:InvoiceLine after LegalMonetaryTotal, in list order.
    ''' </summary>
    <XmlElement("InvoiceLine", Namespace:=Cac, Order:=25)>
    Public Property InvoiceLine As List(Of InvoiceLine)
End Class

''' <summary>
''' The content comes with the extension, so callers can fill it at once.
''' </summary>
Public Class UBLExtension
    ''' <summary>
    ''' Because it is never Nothing on a new object, an unfilled content is still written as an
    ''' empty ExtensionContent element.
    ''' </summary>
    <XmlElement("ExtensionContent", Namespace:=Ext)>
    Public Property ExtensionContent As ExtensionContent = New ExtensionContent()
End Class

''' <summary>
''' Party starts as a new object, so the supplier's cac:Party is written even if nothing fills it;
''' SellerContact stays out until set.
''' </summary>
Public Class AccountingSupplierParty
    <XmlElement("Party", Namespace:=Cac, Order:=0)>
    Public Property Party As Party = New Party()
    <XmlElement("SellerContact", Namespace:=Cac, Order:=1)>
    Public Property SellerContact As SellerContact
End Class

Public Class AccountingCustomerParty
    ''' <summary>
    ''' The only member, so it needs no Order; Party starts filled, as in AccountingSupplierParty.
    ''' </summary>
    <XmlElement("Party", Namespace:=Cac)>
    Public Property Party As Party = New Party()
End Class

Public Class SellerContact
    <XmlElement("ID", Namespace:=Cbc, Order:=0)>
    Public Property ID As String
    <XmlElement("Name", Namespace:=Cbc, Order:=1)>
    Public Property Name As String
End Class

Public Class PartyIdentification
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class PartyName
    <XmlElement("Name", Namespace:=Cbc)>
    Public Property Name As String
End Class

''' <summary>
''' Written in the order street, building number, city, postal zone, address line, country; any
''' member left as Nothing is skipped.
''' </summary>
Public Class PostalAddress
    <XmlElement("StreetName", Namespace:=Cbc, Order:=0)>
    Public Property StreetName As String
    <XmlElement("BuildingNumber", Namespace:=Cbc, Order:=1)>
    Public Property BuildingNumber As String
    <XmlElement("CityName", Namespace:=Cbc, Order:=2)>
    Public Property CityName As String
    <XmlElement("PostalZone", Namespace:=Cbc, Order:=3)>
    Public Property PostalZone As String
    ''' <summary>
    ''' AddressLine and Country are aggregates in Cac, while their inner Line and IdentificationCode
    ''' are in Cbc.
    ''' </summary>
    <XmlElement("AddressLine", Namespace:=Cac, Order:=4)>
    Public Property AddressLine As AddressLine
    <XmlElement("Country", Namespace:=Cac, Order:=5)>
    Public Property Country As Country
End Class

Public Class AddressLine
    <XmlElement("Line", Namespace:=Cbc)>
    Public Property Line As String
End Class

Public Class Country
    <XmlElement("IdentificationCode", Namespace:=Cbc)>
    Public Property IdentificationCode As String
End Class

''' <summary>
''' CompanyID comes before the TaxScheme aggregate, whose ID is the scheme code.
''' </summary>
Public Class PartyTaxScheme
    <XmlElement("CompanyID", Namespace:=Cbc, Order:=0)>
    Public Property CompanyID As String
    <XmlElement("TaxScheme", Namespace:=Cac, Order:=1)>
    Public Property TaxScheme As TaxScheme
End Class

Public Class TaxScheme
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class PartyLegalEntity
    <XmlElement("RegistrationName", Namespace:=Cbc, Order:=0)>
    Public Property RegistrationName As String
    <XmlElement("CompanyLegalForm", Namespace:=Cbc, Order:=1)>
    Public Property CompanyLegalForm As String
End Class

Public Class Contact
    <XmlElement("Name", Namespace:=Cbc, Order:=0)>
    Public Property Name As String
    <XmlElement("ElectronicMail", Namespace:=Cbc, Order:=1)>
    Public Property ElectronicMail As String
End Class

''' <summary>
''' The delivery date and time are plain strings written exactly as set, unlike the formatted header
''' dates.
''' </summary>
Public Class Delivery
    <XmlElement("ActualDeliveryDate", Namespace:=Cbc, Order:=0)>
    Public Property ActualDeliveryDate As String
    <XmlElement("ActualDeliveryTime", Namespace:=Cbc, Order:=1)>
    Public Property ActualDeliveryTime As String
    <XmlElement("DeliveryLocation", Namespace:=Cac, Order:=2)>
    Public Property DeliveryLocation As DeliveryLocation
    <XmlElement("DeliveryParty", Namespace:=Cac, Order:=3)>
    Public Property DeliveryParty As DeliveryParty
End Class

Public Class DeliveryLocation
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class DeliveryParty
    <XmlElement("PartyName", Namespace:=Cac)>
    Public Property PartyName As PartyName
End Class

''' <summary>
''' Written in the order code, note, payment ID, payee account; PaymentID is written exactly as set.
''' </summary>
Public Class PaymentMeans
    <XmlElement("PaymentMeansCode", Namespace:=Cbc, Order:=0)>
    Public Property PaymentMeansCode As String
    <XmlElement("InstructionNote", Namespace:=Cbc, Order:=1)>
    Public Property InstructionNote As String
    <XmlElement("PaymentID", Namespace:=Cbc, Order:=2)>
    Public Property PaymentID As String
    <XmlElement("PayeeFinancialAccount", Namespace:=Cac, Order:=3)>
    Public Property PayeeFinancialAccount As PayeeFinancialAccount
End Class

Public Class PayeeFinancialAccount
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class PaymentTerms
    <XmlElement("Note", Namespace:=Cbc)>
    Public Property Note As String
End Class

Public Class OrderReference
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class DespatchDocumentReference
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class ReceiptDocumentReference
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class OriginatorDocumentReference
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class ContractDocumentReference
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class ProjectReference
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class AdditionalDocumentReference
    <XmlElement("ID", Namespace:=Cbc, Order:=0)>
    Public Property ID As String
    ''' <summary>
    ''' Attachment follows the ID; when it is Nothing, the reference carries only its ID.
    ''' </summary>
    <XmlElement("Attachment", Namespace:=Cac, Order:=1)>
    Public Property Attachment As Attachment
End Class

''' <summary>
''' Elements follow the UBL line order: ID, quantity, net amount, optional allowance, tax, item,
''' price.
''' </summary>
Public Class InvoiceLine
    <XmlElement("ID", Namespace:=Cbc, Order:=0)>
    Public Property ID As String
    <XmlElement("InvoicedQuantity", Namespace:=Cbc, Order:=1)>
    Public Property InvoicedQuantity As InvoicedQuantity
    <XmlElement("LineExtensionAmount", Namespace:=Cbc, Order:=2)>
    Public Property LineExtensionAmount As Amount
    ''' <summary>
    ''' One optional AllowanceCharge per line, unlike the list on the invoice header.
    ''' </summary>
    <XmlElement("AllowanceCharge", Namespace:=Cac, Order:=3)>
    Public Property AllowanceCharge As AllowanceCharge
    <XmlElement("TaxTotal", Namespace:=Cac, Order:=4)>
    Public Property TaxTotal As TaxTotal
    <XmlElement("Item", Namespace:=Cac, Order:=5)>
    Public Property Item As Item
    <XmlElement("Price", Namespace:=Cac, Order:=6)>
    Public Property Price As Price
End Class

''' <summary>
''' unitCode is an attribute and Value the element text, for example unitCode "H87" and 2.
''' </summary>
Public Class InvoicedQuantity
    <XmlAttribute("unitCode")>
    Public Property UnitCode As String
    ''' <summary>
    ''' XmlSerializer writes the decimal in invariant form with its own scale, so 2D gives 2 and
    ''' 2.50D gives 2.50.
    ''' </summary>
    <XmlText>
    Public Property Value As Decimal
End Class

Public Class Price
    <XmlElement("PriceAmount", Namespace:=Cbc, Order:=0)>
    Public Property PriceAmount As Amount
    ''' <summary>
    ''' BaseQuantity reuses InvoicedQuantity, so it also carries a unitCode attribute.
    ''' </summary>
    <XmlElement("BaseQuantity", Namespace:=Cbc, Order:=1)>
    Public Property BaseQuantity As InvoicedQuantity
End Class

Public Class AllowanceCharge
    ''' <summary>
    ''' Kept as a String, so its text is written exactly as set, with no Boolean formatting.
    ''' </summary>
    <XmlElement("ChargeIndicator", Namespace:=Cbc, Order:=0)>
    Public Property ChargeIndicator As String
    <XmlElement("AllowanceChargeReason", Namespace:=Cbc, Order:=1)>
    Public Property AllowanceChargeReason As String
    <XmlElement("Amount", Namespace:=Cbc, Order:=2)>
    Public Property Amount As Amount
    <XmlElement("BaseAmount", Namespace:=Cbc, Order:=3)>
    Public Property BaseAmount As Amount
    <XmlElement("TaxCategory", Namespace:=Cac, Order:=4)>
    Public Property TaxCategory As TaxCategory
End Class

Public Class TaxTotal
    <XmlElement("TaxAmount", Namespace:=Cbc, Order:=0)>
    Public Property TaxAmount As Amount
    <XmlElement("TaxSubtotal", Namespace:=Cac, Order:=1)>
    Public Property TaxSubtotal As List(Of TaxSubtotal)
End Class

Public Class TaxCategory
    <XmlElement("ID", Namespace:=Cbc, Order:=0)>
    Public Property ID As String
    <XmlElement("Name", Namespace:=Cbc, Order:=1)>
    Public Property Name As String
    ''' <summary>
    ''' A Percent of Nothing is left out altogether, not written as xsi:nil: category O must carry
    ''' no cbc:Percent. PercentValue writes it.
    ''' </summary>
    <XmlIgnore>
    Public Property Percent As Decimal?
    ''' <summary>
    ''' XmlSerializer reads and writes this member; it turns the nullable Percent into a plain
    ''' Decimal, 0 when Percent is Nothing.
    ''' </summary>
    <XmlElement("Percent", Namespace:=Cbc, Order:=2)>
    Public Property PercentValue As Decimal
        Get
            Return Percent.GetValueOrDefault()
        End Get
        Set(value As Decimal)
            ' Reading XML back sets Percent, so a parsed cbc:Percent counts as present when the
            ' object is written again.
            Percent = value
        End Set
    End Property
    <XmlElement("TaxExemptionReasonCode", Namespace:=Cbc, Order:=3)>
    Public Property TaxExemptionReasonCode As String
    <XmlElement("TaxExemptionReason", Namespace:=Cbc, Order:=4)>
    Public Property TaxExemptionReason As String
    <XmlElement("TaxScheme", Namespace:=Cac, Order:=5)>
    Public Property TaxScheme As TaxScheme

    ''' <summary>
    ''' XmlSerializer calls ShouldSerialize plus the property name before writing it. Only a Nothing
    ''' Percent returns False, so Percent 0 still writes 0 and Percent 25 writes 25.
    ''' </summary>
    Public Function ShouldSerializePercentValue() As Boolean
        Return Percent.HasValue
    End Function
End Class

''' <summary>
''' Each total left as Nothing is skipped; the rest keep the Order sequence shown.
''' </summary>
Public Class LegalMonetaryTotal
    <XmlElement("LineExtensionAmount", Namespace:=Cbc, Order:=0)>
    Public Property LineExtensionAmount As Amount
    <XmlElement("TaxExclusiveAmount", Namespace:=Cbc, Order:=1)>
    Public Property TaxExclusiveAmount As Amount
    <XmlElement("TaxInclusiveAmount", Namespace:=Cbc, Order:=2)>
    Public Property TaxInclusiveAmount As Amount
    <XmlElement("AllowanceTotalAmount", Namespace:=Cbc, Order:=3)>
    Public Property AllowanceTotalAmount As Amount
    <XmlElement("PayableAmount", Namespace:=Cbc, Order:=4)>
    Public Property PayableAmount As Amount
End Class

Public Class ItemIdentification
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

Public Class CommodityClassification
    <XmlElement("ItemClassificationCode", Namespace:=Cbc)>
    Public Property ItemClassificationCode As ItemClassificationCode
End Class

''' <summary>
''' Same first five elements as TaxCategory, but Percent is a plain Decimal with no ShouldSerialize,
''' so cbc:Percent is written in every case, as 0 when unset.
''' </summary>
Public Class HRTaxCategoryType
    <XmlElement("ID", Namespace:=Cbc, Order:=0)>
    Public Property ID As String
    <XmlElement("Name", Namespace:=Cbc, Order:=1)>
    Public Property Name As String
    <XmlElement("Percent", Namespace:=Cbc, Order:=2)>
    Public Property Percent As Decimal
    <XmlElement("TaxExemptionReasonCode", Namespace:=Cbc, Order:=3)>
    Public Property TaxExemptionReasonCode As String
    <XmlElement("TaxExemptionReason", Namespace:=Cbc, Order:=4)>
    Public Property TaxExemptionReason As String
    <XmlElement("HRTaxScheme", Namespace:=HrExtAc, Order:=5)>
    Public Property HRTaxScheme As HRTaxSchemeType
End Class

Public Class HRTaxSchemeType
    <XmlElement("ID", Namespace:=Cbc)>
    Public Property ID As String
End Class

''' <summary>
''' OutgoingInvoice's envelopes: no code fills them yet.
''' </summary>
Public Class InvoiceEnvelope
End Class

''' <summary>
''' It has no members, so an instance would serialize as an empty element.
''' </summary>
Public Class AttachedDocumentEnvelope
End Class
