''' <summary>
''' Maps UBL attachment, extension and signature elements for XmlSerializer, naming each element or
''' attribute and its namespace explicitly. ExtensionContent carries the HR fiscal data and then the
''' document signatures. The signatures wrap SignatureInformation entries, which pass their content
''' through untyped. Attachment writes mimeCode and filename on its own element, beside the embedded
''' binary child.
''' </summary>
Public Class Attachment
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="EmbeddedDocumentBinaryObject",
Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Property EmbeddedDocumentBinaryObject() As eRacuniComm.EmbeddedDocumentBinaryObject
    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="mimeCode")>
    Public Property MimeCode As String
    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="filename")>
    Public Property Filename As String
End Class

Public Class ExtensionContent

    ''' <summary>
    ''' Order puts HRFISK20Data ahead of UBLDocumentSignatures in the output. XmlSerializer expects
    ''' Order on every element member of a class once any one member uses it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("HRFISK20Data",
       Namespace:="urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1",
       Order:=0)>
    Public Property HRFISK20Data() As HRFISK20DataType

    <System.Xml.Serialization.XmlElementAttribute(ElementName:="UBLDocumentSignatures",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2",
       Order:=1)>
    Public Property UBLDocumentSignatures() As UBLDocumentSignatures

End Class

Public Class SignatureInformation
    ''' <summary>
    ''' Any child elements are kept as raw XmlElement nodes, so the signature content gets no typed
    ''' mapping here.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElementAttribute(Order:=0)>
    Public Property Any As System.Xml.XmlElement()
End Class
Public Class UBLDocumentSignatures

    <System.Xml.Serialization.XmlElementAttribute(ElementName:="SignatureInformation",
       Namespace:="urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")>
    Public Property SignatureInformation As List(Of SignatureInformation) = New List(Of SignatureInformation) From {New SignatureInformation()}

End Class

Public Class UBLExtensions
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="UBLExtension",
Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")>
    Public Property UBLExtension As List(Of eRacuniComm.UBLExtension) = New List(Of eRacuniComm.UBLExtension) From {New UBLExtension}
End Class
