' Serializes a tax subtotal as TaxableAmount, then TaxAmount, then TaxCategory. The two amounts
' use the basic-components namespace and the category uses the aggregate-components namespace.
Imports System.Xml.Serialization
Public Class TaxSubtotal
    <XmlElement("TaxableAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=0)>
    Public Property TaxableAmount As Amount
    <XmlElement("TaxAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=1)>
    Public Property TaxAmount As Amount
    <XmlElement("TaxCategory", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=2)>
    Public Property TaxCategory As TaxCategory
End Class
