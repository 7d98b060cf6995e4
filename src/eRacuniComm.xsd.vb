''' <summary>
''' Maps the HR extension aggregates and item details to XML for XmlSerializer. HRFISK20DataType is
''' the root: it holds an HRObracunPDVPoNaplati string, an HRTaxTotalType and an
''' HRMonetaryTotalType. The tax total holds a total tax Amount plus repeated subtotals, each with a
''' taxable amount, a tax amount and a category. The monetary total holds the tax-exclusive and
''' out-of-scope amounts. Amount-like classes put the number in the element text and the currency in
''' an attribute. Standard amounts use the CommonBasicComponents namespace, while the wrappers use
''' the HR extension namespace. Order attributes fix the element sequence regardless of declaration
''' order.
''' </summary>
Public Class Amount
    <System.Xml.Serialization.XmlAttributeAttribute("currencyID")>
    Public Property currencyID As String
    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value As Decimal
End Class

Public Class HRFISK20DataType

    <System.Xml.Serialization.XmlElementAttribute("HRObracunPDVPoNaplati",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=0)>
    Public Property HRObracunPDVPoNaplati As String

    <System.Xml.Serialization.XmlElementAttribute("HRTaxTotal",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=1)>
    Public Property HRTaxTotal() As HRTaxTotalType

    <System.Xml.Serialization.XmlElementAttribute("HRLegalMonetaryTotal",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=2)>
    Public Property HRLegalMonetaryTotal() As HRMonetaryTotalType

End Class

Public Class HRMonetaryTotalType

    <System.Xml.Serialization.XmlElementAttribute("TaxExclusiveAmount",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2",
       Order:=0)>
    Public Property TaxExclusiveAmount() As Amount

    ''' <summary>
    ''' This property is typed as OutOfScopeOfVATAmountType, which adds a currencyCodeListVersionID
    ''' attribute that Amount lacks.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("OutOfScopeOfVATAmount",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=1)>
    Public Property OutOfScopeOfVATAmount As OutOfScopeOfVATAmountType

End Class

Public Class HRTaxSubtotalType

    <System.Xml.Serialization.XmlElementAttribute("TaxableAmount",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2",
       Order:=0)>
    Public Property TaxableAmount() As Amount

    <System.Xml.Serialization.XmlElementAttribute("TaxAmount",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2",
       Order:=1)>
    Public Property TaxAmount() As Amount

    ''' <summary>
    ''' With Order 2, HRTaxCategory is written after both amounts.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("HRTaxCategory",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=2)>
    Public Property HRTaxCategory() As HRTaxCategoryType

End Class


Public Class HRTaxTotalType

    <System.Xml.Serialization.XmlElementAttribute("TaxAmount",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2",
       Order:=0)>
    Public Property TaxAmount() As Amount

    ''' <summary>
    ''' There is no wrapper element: each array entry is written as its own HRTaxSubtotal element
    ''' after TaxAmount, and a Nothing array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("HRTaxSubtotal",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=1)>
    Public Property HRTaxSubtotal() As HRTaxSubtotalType()

End Class


Public Class OutOfScopeOfVATAmountType

    <System.Xml.Serialization.XmlAttributeAttribute("currencyID")>
    Public Property CurrencyID() As String

    ''' <summary>
    ''' Nothing-valued attributes are left out of the output, so this attribute appears only when it
    ''' is set.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute("currencyCodeListVersionID")>
    Public Property CurrencyCodeListVersionID() As String

    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As Decimal

End Class


''' <summary>
''' Order values, not declaration order, decide the sequence. Description (0) is written before Name
''' (1), and BuyersItemIdentification (2) before SellersItemIdentification (3).
''' </summary>
Public Class Item

    <System.Xml.Serialization.XmlElementAttribute("Name",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2",
       Order:=1)>
    Public Property Name() As String

    <System.Xml.Serialization.XmlElementAttribute("Description",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2",
       Order:=0)>
    Public Property Description() As String

    <System.Xml.Serialization.XmlElementAttribute("SellersItemIdentification",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2",
       Order:=3)>
    Public Property SellersItemIdentification As ItemIdentification

    <System.Xml.Serialization.XmlElementAttribute("BuyersItemIdentification",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2",
       Order:=2)>
    Public Property BuyersItemIdentification As ItemIdentification

    <System.Xml.Serialization.XmlElementAttribute("StandardItemIdentification",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2",
       Order:=4)>
    Public Property StandardItemIdentification As ItemIdentification

    <System.Xml.Serialization.XmlElementAttribute("CommodityClassification",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2",
       Order:=5)>
    Public Property CommodityClassification As CommodityClassification

    <System.Xml.Serialization.XmlElementAttribute("ClassifiedTaxCategory",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2",
       Order:=6)>
    Public Property ClassifiedTaxCategory As TaxCategory

End Class


Public Class ItemClassificationCode

    ''' <summary>
    ''' listID is an attribute of the element, and Value is its text content.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute("listID")>
    Public Property ListID() As String

    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value As String

End Class
