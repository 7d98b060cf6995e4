Imports System.Globalization
Imports System.Xml.Serialization

Public Class InvoicePeriod
    ''' <summary>
    ''' StartDate is kept out of the XML. StartDateString below holds its text form.
    ''' </summary>
    <XmlIgnore>
    Public Property StartDate As Date?
    <XmlElement(ElementName:="StartDate", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=0)>
    Public ReadOnly Property StartDateString As String
        Get
            If StartDate.HasValue Then
                ' The invariant culture keeps the yyyy-MM-dd digits and hyphens the same
                ' whatever the thread culture is.
                Return StartDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Else
                ' Gives Nothing when no start date is set.
                Return Nothing
            End If
        End Get
    End Property
    <XmlIgnore>
    Public Property EndDate As Date?
    <XmlElement(ElementName:="EndDate", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=1)>
    Public ReadOnly Property EndDateString As String
        Get
            If EndDate.HasValue Then
                Return EndDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Else
                Return Nothing
            End If
        End Get
    End Property

    <XmlElement(ElementName:="Description", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=2)>
    Public Property Description As String
    ''' <summary>
    ''' Every new instance starts at "3". When reading XML, the value is replaced only if the
    ''' element is present.
    ''' </summary>
    <XmlElement(ElementName:="DescriptionCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=3)>
    Public Property DescriptionCode As String = "3"
End Class
