' Models a party for XmlSerializer. As a root it becomes a Party element in the
' aggregate-components namespace, and when nested, its element name comes from the property that
' holds it. Its seven children are written in their Order values, EndpointID first. EndpointID
' uses the basic-components namespace and the rest use the aggregate-components namespace. A child
' left Nothing writes no element.
Imports System.Xml.Serialization
<XmlRoot("Party", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
Public Class Party
    ''' <summary>
    ''' Once any member carries an Order, XmlSerializer requires every serialized member to have
    ''' one, so a new property needs an Order too.
    ''' </summary>
    <XmlElement("EndpointID", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=0)>
    Public Property EndpointID As EndpointID
    <XmlElement("PartyIdentification", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=1)>
    Public Property PartyIdentification As PartyIdentification

    <XmlElement("PartyName", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=2)>
    Public Property PartyName As PartyName

    <XmlElement("PostalAddress", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=3)>
    Public Property PostalAddress As PostalAddress

    <XmlElement("PartyTaxScheme", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=4)>
    Public Property PartyTaxScheme As PartyTaxScheme

    <XmlElement("PartyLegalEntity", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=5)>
    Public Property PartyLegalEntity As PartyLegalEntity

    <XmlElement("Contact", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", Order:=6)>
    Public Property Contact As Contact

End Class
