Namespace Global.Tipovi

    ''' <summary>
    ''' Local settings of the workstation. ConnectionString names the SQLite database made from
    ''' ERacuni.sql, for example "Data Source=/path/eracuni.db".
    ''' </summary>
    Public Class OpcijeLokalno
        Public Property ConnectionString As String = String.Empty
    End Class

    Public Class OpcijeOperater
    End Class

    ''' <summary>
    ''' The company's options. Every string starts empty, so callers can read .Length at once.
    ''' </summary>
    Public Class OpcijeTvrtka
        Public Property OIB As String = String.Empty
        Public Property NazivTvrtke As String = String.Empty
        Public Property Adresa As String = String.Empty
        Public Property AdresaKBR As String = String.Empty
        Public Property Sjediste As String = String.Empty
        Public Property Posta As String = String.Empty
        Public Property Mail As String = String.Empty
        Public Property OdgovornaOsoba As String = String.Empty
        Public Property IBAN As String = String.Empty
        Public Property eRacuniCountryCode As String = String.Empty
        Public Property eRacuniTaxSchemeId As String = String.Empty
        Public Property eRacuniInvoiceOpisPlacanja As String = String.Empty
        Public Property eRacuniCompanyLegalForm As String = String.Empty
        Public Property eRacuniEANArtikliKolona As String = String.Empty
        Public Property HRObracunPDVPoNaplati As String = String.Empty
        Public Property eUserCertifikatePath As String = String.Empty
        Public Property eRacuniCertifikatePass As String = String.Empty
        Public Property eRacuniApiKey As String = String.Empty
        Public Property eSoftwareID As String = String.Empty
        Public Property eRacuniUser As String = String.Empty
        Public Property eRacuniPass As String = String.Empty
        Public Property FakturaCijenaDecimala As Integer = 2
        Public Property ZaokruzivanjeDecimala As MidpointRounding = MidpointRounding.AwayFromZero
        Public Property eRacuniPDF As Boolean

        ''' <summary>
        ''' The street with its house number: "Ilica" and "12" give "Ilica 12"; without AdresaKBR
        ''' the address alone.
        ''' </summary>
        Public Function DajPunuAdresu() As String
            If AdresaKBR.Length > 0 Then Return Adresa & " " & AdresaKBR
            Return Adresa
        End Function
    End Class

End Namespace
