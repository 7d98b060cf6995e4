''' <summary>
''' Tests partner checks on a one-row table shaped like the partner data: that an OIB is valid with
''' or without the HR prefix, that the address has a house number, and that a row with an
''' ElectronicID is refused.
''' </summary>
Public Class PartnerTests

    Private Shared Function Partner(oib As String, adresa As String) As DataRow
        Dim tablica As New DataTable()
        For Each naziv As String In {"OIB", "Adresa", "Mjesto", "Posta", "Drzava", "ElectronicID"}
            tablica.Columns.Add(naziv, GetType(String))
        Next
        Return tablica.Rows.Add(oib, adresa, "Zagreb", "10000", "HR", "")
    End Function

    <Fact>
    Public Sub CheckOIB_ProvjeravaKontrolnuZnamenkuIPrefiks()
        Assert.True(CheckOIB(OIBTvrtke))
        ' This differs from OIBTvrtke only in the last, check digit, so it must fail.
        Assert.False(CheckOIB("12345678904"))
        Assert.True(CheckOIB("HR" & OIBTvrtke))
    End Sub

    <Fact>
    Public Sub ProvijeraERacuniPartner_TraziValjaniOIBIKucniBroj()
        Assert.True(ProvijeraERacuniPartner(Partner(OIBTvrtke, "Ilica 12a")))
        Assert.False(ProvijeraERacuniPartner(Partner("12345678904", "Ilica 12a")))
        ' An address with no house number fails even with a valid OIB.
        Assert.False(ProvijeraERacuniPartner(Partner(OIBTvrtke, "Ilica bb")))
    End Sub

    <Fact>
    Public Sub ProvijeraERacuniMozeStatus_OdbijaPoslaniDokument()
        Dim redak As DataRow = Partner(OIBTvrtke, "Ilica 12")
        Assert.True(ProvijeraERacuniMozeStatus(redak))
        redak("ElectronicID") = "123"
        Assert.False(ProvijeraERacuniMozeStatus(redak))
    End Sub

End Class
