' Defines the data shapes for outgoing electronic invoices and two bindable models: one for bank
' transaction filtering and one for extra invoice fields. The XML-mapped classes nest into one
' tree for XmlSerializer, with OutgoingInvoicesData at the root, OutgoingHeader and
' OutgoingInvoice beneath it, and attachment content in EmbeddedDocumentBinaryObject.
' EplatiGetTransactionsExtension owns a DataTable schema and builds a row-filter expression over
' that table's columns from its FilterString. ERacunEkstenzijaModel holds invoice reference,
' delivery and type fields, and raises PropertyChanged from most setters so bound views refresh.
Imports System.Xml.Serialization
Imports System.ComponentModel
Public Class EmbeddedDocumentBinaryObject
    ''' <summary>
    ''' The constructor only fills the encodingCode attribute. Value is written as element text
    ''' exactly as assigned, so it must already hold the encoded content.
    ''' </summary>
    Public Sub New()
        ' inicijalne vrijednosti za base64 encoding
        Me.EncodingCode = "base64"
    End Sub
    <XmlAttribute(AttributeName:="encodingCode")>
    Public Property EncodingCode As String
    <XmlAttribute(AttributeName:="mimeCode")>
    Public Property MimeCode As String
    <XmlAttribute(AttributeName:="filename")>
    Public Property Filename As String
    <XmlText()> ' sadržaj dodataka
    Public Property Value As String
End Class

''' <summary>
''' Root and member elements share one namespace URI. Changing it here without also changing it on
''' the members would split the document across namespaces.
''' </summary>
<XmlRoot("OutgoingInvoicesData", [Namespace]:="http://fina.hr/eracun/erp/OutgoingInvoicesData/v3.2")>
Public Class OutgoingInvoicesData
    <XmlElement(ElementName:="Header", [Namespace]:="http://fina.hr/eracun/erp/OutgoingInvoicesData/v3.2")>
    Public Property Header As OutgoingHeader

    ''' <summary>
    ''' Without a wrapper attribute, each list item is written as its own repeated OutgoingInvoice
    ''' element directly under the root. A Nothing list writes no invoice elements.
    ''' </summary>
    <XmlElement(ElementName:="OutgoingInvoice", [Namespace]:="http://fina.hr/eracun/erp/OutgoingInvoicesData/v3.2")>
    Public Property OutgoingInvoice As List(Of OutgoingInvoice)
End Class

Public Class OutgoingHeader
    <XmlElement(ElementName:="SupplierID")>
    Public Property SupplierID As String
    ''' <summary>
    ''' 1 - računi / 9 - nalog
    ''' </summary>
    <XmlElement(ElementName:="InvoiceType")>
    Public Property InvoiceType As Int32 = 1
End Class

Public Class OutgoingInvoice
    <XmlElement(ElementName:="SupplierInvoiceID")>
    Public Property SupplierInvoiceID As String
    <XmlElement(ElementName:="BuyerID")>
    Public Property BuyerID As String
    <XmlElement(ElementName:="InvoiceEnvelope", [Namespace]:="http://fina.hr/eracun/erp/OutgoingInvoicesData/v3.2")>
    Public Property InvoiceEnvelope As InvoiceEnvelope
    <XmlElement(ElementName:="AttachedDocumentEnvelope", [Namespace]:="http://fina.hr/eracun/erp/OutgoingInvoicesData/v3.2")>
    Public Property AttachedDocumentEnvelope As AttachedDocumentEnvelope
End Class

Public Class EplatiGetTransactionsExtension
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' This is separate from PropertyChanged. Only FilterString raises it, so listeners must
    ''' subscribe to this event to re-filter.
    ''' </summary>
    Public Event FilterStringChanged()
    Private _FilterString As String = String.Empty
    Private _IsSavingVisible As Boolean
    Public Property DatumOd As Date
    Public Property DatumDo As Date
    Public Property FilterString As String
        Get
            Return _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
            ' Raised on every assignment, even when the value is unchanged.
            RaiseEvent FilterStringChanged()
        End Set
    End Property
    Public Property IsSavingVisible As Boolean
        Get
            Return _IsSavingVisible
        End Get
        Set(ByVal Value As Boolean)
            _IsSavingVisible = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSavingVisible"))
        End Set
    End Property
    Public Property ListaFaktura As List(Of Int32)
    Public Property ListaFakturaMalo As List(Of Int32)
    Public Property ListaAvans As List(Of Int32)
    Public Property ListaFakturaUlazna As List(Of Int32)
    ''' <summary>
    ''' Initialize runs first so Transactions exists before any caller can use the object. New
    ''' Date(y, m, d) drops the time part. For example, on 15 March at 14:30 this gives DatumOd = 1
    ''' March 00:00 and DatumDo = 15 March 00:00.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Call Me.Initialize()
        DatumOd = New Date(Now.Year, Now.Month, 1)
        DatumDo = New Date(Now.Year, Now.Month, Now.Day)
        ' ClearLists assumes all four lists are non-null, and they are created only here.
        ListaFaktura = New List(Of Int32)
        ListaFakturaMalo = New List(Of Int32)
        ListaAvans = New List(Of Int32)
        ListaFakturaUlazna = New List(Of Int32)
    End Sub
    Public Property Transactions As Data.DataTable
    Private Sub Initialize()
        ' Column names here must match the names used in TranasakcijeFilterString exactly, or the
        ' filter expression fails when applied.
        Transactions = New DataTable("Transactions")
        With Me.Transactions.Columns
            .Add("ParentIBAN", GetType(String))
            .Add("transactionId", GetType(String))
            .Add("entryReference", GetType(String))
            .Add("endToEndId", GetType(String))
            .Add("bookingDate", GetType(Date))
            .Add("valueDate", GetType(Date))
            .Add("transactionAmount", GetType(Decimal))
            .Add("transactionAmountCurrency", GetType(String))
            .Add("partnerName", GetType(String))
            .Add("partnerIBAN", GetType(String))
            .Add("remittanceInformationUnstructured", GetType(String))
            .Add("remittanceInformationStructured", GetType(String))
            .Add("merChangeTime", GetType(Date))
            .Add("ZiroId", GetType(Int32))
            .Add("DocumentId", GetType(Int32))
            .Add("Datum", GetType(Date))
            .Add("VrstaDokument", GetType(Int32))
            .Add("IznosUplata", GetType(Decimal))
            .Add("IznosIsplata", GetType(Decimal))
            .Add("Poveznica", GetType(String))
        End With
    End Sub
    ''' <summary>
    ''' Returns a DataColumn expression for a row filter. An empty string means no filter. Otherwise
    ''' the value is matched as a substring, with leading and trailing %, against five text columns
    ''' and three non-text columns. The date and amount columns are first converted to strings,
    ''' because LIKE only works on text. The OR chain means a row is kept if any column contains the
    ''' value.
    ''' </summary>
    Public Function TranasakcijeFilterString() As String
        Dim FilterString As String = String.Empty
        If String.IsNullOrEmpty(_FilterString) Then
            FilterString = String.Empty
        Else
            ' Escaping happens once and the result is reused in all eight comparisons. For
            ' example, 50% becomes 50[%] and is matched as a literal percent sign.
            Dim filterValue As String = EscapeLikeValue(_FilterString)
            FilterString = "ParentIBAN LIKE '%" + filterValue + "%' OR partnerName LIKE '%" _
                            + filterValue + "%' OR partnerIBAN LIKE '%" _
                            + filterValue + "%' OR remittanceInformationStructured LIKE '%" _
                            + filterValue + "%' OR remittanceInformationUnstructured LIKE '%" _
                            + filterValue + "%' OR Convert(bookingDate, 'System.String') LIKE '%" _
                            + filterValue + "%' OR Convert(valueDate, 'System.String') LIKE '%" _
                            + filterValue + "%' OR Convert(transactionAmount, 'System.String') LIKE '%" + filterValue + "%'"
        End If
        Return FilterString
    End Function
    ''' <summary>
    ''' Makes user text safe inside a quoted LIKE literal. The wildcards * and % and the bracket
    ''' characters are wrapped in brackets so they match themselves. A single quote is doubled so it
    ''' does not end the literal: O'Neil becomes O''Neil. All other characters pass through
    ''' unchanged.
    ''' </summary>
    Private Shared Function EscapeLikeValue(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Empties the lists in place rather than replacing them, so any outside reference to a list
    ''' sees the cleared contents.
    ''' </summary>
    Public Sub ClearLists()
        ListaFaktura.Clear()
        ListaFakturaMalo.Clear()
        ListaAvans.Clear()
        ListaFakturaUlazna.Clear()
    End Sub
End Class

Public Class ERacunEkstenzijaModel
    Implements INotifyPropertyChanged
    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private _SifraFina As String
    Private _ReferencaNarudzbenica As String
    Private _ReferencaOtpremnica As String
    Private _ReferencaPonuda As String
    Private _ReferencaUgovor As String
    Private _ReferencaPrimka As String
    Private _ReferencaKupac As String
    Private _ReferencaProjekt As String
    Private _DeliveryID As String
    Private _DeliveryCity As String
    Private _DeliveryAdress As String
    Private _ProfileID As String = "P1"
    Private _InvoiceTypeCode As Integer = 380
    ''' <summary>
    ''' The name is passed as a string literal from each setter. Renaming a property without
    ''' updating its literal makes bindings miss the change.
    ''' </summary>
    Private Sub Notify(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    ''' <summary>
    ''' Like every setter in this class that calls Notify, this raises PropertyChanged on every
    ''' assignment, with no check for an equal value.
    ''' </summary>
    Public Property SifraFina As String
        Get
            Return _SifraFina
        End Get
        Set(value As String)
            _SifraFina = value
            Notify("SifraFina")
        End Set
    End Property
    Public Property ReferencaNarudzbenica As String
        Get
            Return _ReferencaNarudzbenica
        End Get
        Set(value As String)
            _ReferencaNarudzbenica = value
            Notify("ReferencaNarudzbenica")
        End Set
    End Property
    Public Property ReferencaOtpremnica As String
        Get
            Return _ReferencaOtpremnica
        End Get
        Set(value As String)
            _ReferencaOtpremnica = value
            Notify("ReferencaOtpremnica")
        End Set
    End Property
    Public Property ReferencaPonuda As String
        Get
            Return _ReferencaPonuda
        End Get
        Set(value As String)
            _ReferencaPonuda = value
            Notify("ReferencaPonuda")
        End Set
    End Property
    Public Property ReferencaUgovor As String
        Get
            Return _ReferencaUgovor
        End Get
        Set(value As String)
            _ReferencaUgovor = value
            Notify("ReferencaUgovor")
        End Set
    End Property
    Public Property ReferencaPrimka As String
        Get
            Return _ReferencaPrimka
        End Get
        Set(value As String)
            _ReferencaPrimka = value
            Notify("ReferencaPrimka")
        End Set
    End Property
    Public Property ReferencaKupac As String
        Get
            Return _ReferencaKupac
        End Get
        Set(value As String)
            _ReferencaKupac = value
            Notify("ReferencaKupac")
        End Set
    End Property
    Public Property ReferencaProjekt As String
        Get
            Return _ReferencaProjekt
        End Get
        Set(value As String)
            _ReferencaProjekt = value
            Notify("ReferencaProjekt")
        End Set
    End Property
    Public Property DeliveryID As String
        Get
            Return _DeliveryID
        End Get
        Set(value As String)
            _DeliveryID = value
            Notify("DeliveryID")
        End Set
    End Property
    Public Property DeliveryCity As String
        Get
            Return _DeliveryCity
        End Get
        Set(value As String)
            _DeliveryCity = value
            Notify("DeliveryCity")
        End Set
    End Property
    Public Property DeliveryAdress As String
        Get
            Return _DeliveryAdress
        End Get
        Set(value As String)
            _DeliveryAdress = value
            Notify("DeliveryAdress")
        End Set
    End Property
    Public Property ProfileID As String
        Get
            Return _ProfileID
        End Get
        Set(value As String)
            _ProfileID = value
            Notify("ProfileID")
        End Set
    End Property
    Public Property InvoiceTypeCode As Integer
        Get
            Return _InvoiceTypeCode
        End Get
        Set(value As Integer)
            _InvoiceTypeCode = value
            Notify("InvoiceTypeCode")
        End Set
    End Property
    ''' <summary>
    ''' Datum and DatumImaValue are auto-properties that raise no PropertyChanged. Datum starts at
    ''' the construction moment, time included, so bound views are not told when these change.
    ''' </summary>
    Public Property Datum As Date = Now
    Public Property DatumImaValue As Boolean
    Private _HRObracunPDVPoNaplati As String
    Public Property HRObracunPDVPoNaplati As String
        Get
            Return _HRObracunPDVPoNaplati
        End Get
        Set(value As String)
            _HRObracunPDVPoNaplati = value
            Notify("HRObracunPDVPoNaplati")
        End Set
    End Property
End Class
