' Holds an invoice period's start and end as nullable dates and hands them to XmlSerializer
' through string shadow properties in invariant yyyy-MM-dd form. The serializer skips the Date?
' properties and reads and writes only the strings, so an unset date writes no element, and an
' absent or empty element leaves the date Nothing. Elements come out in Order sequence: StartDate,
' EndDate, Description, DescriptionCode.
Imports System.Globalization
Imports System.Xml.Serialization

Public Class InvoicePeriod
    <XmlIgnore>
    Public Property StartDate As Date?
    <XmlElement(ElementName:="StartDate", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=0)>
    Public Property StartDateString As String
        Get
            If StartDate.HasValue Then
                ' The invariant culture keeps the output independent of the machine's locale, and
                ' the month and day are zero-padded to two digits.
                Return StartDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Else
                Return Nothing
            End If
        End Get
        ' The setter lets the XML serializer write the element and read it back into StartDate.
        Set(value As String)
            ' ParseExact throws a FormatException for any text not exactly in yyyy-MM-dd form,
            ' such as a value with a time part.
            StartDate = If(String.IsNullOrEmpty(value), CType(Nothing, Date?), Date.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture))
        End Set
    End Property
    <XmlIgnore>
    Public Property EndDate As Date?
    <XmlElement(ElementName:="EndDate", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=1)>
    Public Property EndDateString As String
        Get
            If EndDate.HasValue Then
                Return EndDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            EndDate = If(String.IsNullOrEmpty(value), CType(Nothing, Date?), Date.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture))
        End Set
    End Property

    <XmlElement(ElementName:="Description", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=2)>
    Public Property Description As String
    <XmlElement(ElementName:="DescriptionCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", Order:=3)>
    Public Property DescriptionCode As String = "3"
End Class
