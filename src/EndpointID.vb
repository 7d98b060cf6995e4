' Maps an element whose text is Value and whose schemeID attribute is SchemeID.
Imports System.Xml.Serialization
Public Class EndpointID
    <XmlAttribute("schemeID")>
    Public Property SchemeID As String
    <XmlText>
    Public Property Value As String
End Class
