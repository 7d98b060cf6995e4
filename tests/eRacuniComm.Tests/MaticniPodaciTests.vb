''' <summary>
''' Checks how master data in a Baza.Glavna becomes e-invoice line fields: the constructor fills
''' units and tax rates and also assigns the same object to the global kGlavna, and each test passes
''' it to the EDokument lookup and fill functions, which write into one shared article row. Units
''' without a code fall back to H87, tax fills refuse rows whose category needs a reason they lack,
''' and GTIN is taken from a column named in the company options.
''' </summary>
Public Class MaticniPodaciTests

    Private ReadOnly glavna As New Baza.Glavna()
    ''' <summary>
    ''' This is one row from TablicaArtikli that every fill overwrites, so each assert reads what
    ''' the last call wrote.
    ''' </summary>
    Private ReadOnly stavka As DataRow = New ERacuniSlanjeRacuna().TablicaArtikli.NewRow()

    Public Sub New()
        glavna.TablaMjere.Rows.Add("sat", "HUR")
        glavna.TablaMjere.Rows.Add("pak", "")
        glavna.TablaPorezi.Rows.Add(1, "S", 25D, "")
        glavna.TablaPorezi.Rows.Add(2, "E", 0D, "Oslobođeno po čl. 39")
        ' Rows 2 and 3 differ only in the exemption reason, row 4 is AE with no reason and row 5
        ' has an empty category; the tests below depend on these differences.
        glavna.TablaPorezi.Rows.Add(3, "E", 0D, "")
        glavna.TablaPorezi.Rows.Add(4, "AE", 0D, "")
        glavna.TablaPorezi.Rows.Add(5, "", 25D, "")
        kGlavna = glavna
    End Sub

    <Fact>
    Public Sub Mjere_KodIzGlavneInaceH87()
        Assert.True(EDokumentProvjeriMjeru("sat", glavna))
        Assert.False(EDokumentProvjeriMjeru("pak", glavna))
        Assert.False(EDokumentProvjeriMjeru("kom", glavna))
        Assert.True(EDokumentPopuniMjeru(stavka, "sat", glavna))
        Assert.Equal("HUR", stavka("unitCode").ToString())
        ' A unit with an empty code and an unknown unit both return False and leave H87 in
        ' unitCode.
        For Each bezKoda As String In {"pak", "kom"}
            EDokumentPopuniMjeru(stavka, bezKoda, glavna)
            Assert.Equal("H87", stavka("unitCode").ToString())
        Next
    End Sub

    <Fact>
    Public Sub Porezi_KategorijaStopaRazlogIShema()
        Dim oznaka As String = Nothing
        Assert.True(EDokumentProvjeriPorez(1, glavna, oznaka))
        Assert.Equal("S", oznaka)
        Assert.True(EDokumentPopuniPorez(stavka, 2, glavna))
        Assert.Equal({"E", "0", "Oslobođeno po čl. 39", "HR:E", "VAT", "ZeroRated"},
                     {"CategoryID", "POREZ_STOPA", "XMLReason", "CategoryName", "SchemeName", "SchemeTaxTypeCode"}.Select(Function(k) stavka(k).ToString()))
        Assert.True(EAvansDokumentPopuniPorez(stavka, 1, True, glavna))
        ' For S the category name is built from the rate, so 25 gives HR:PDV25.
        Assert.Equal({"S", "25", "HR:PDV25"}, {"CategoryID", "POREZ_STOPA", "CategoryName"}.Select(Function(k) stavka(k).ToString()))
        Assert.Equal(7, TablicaTaxType.Rows.Count)
    End Sub

    <Fact>
    Public Sub Porezi_RazlogJeObavezanPoPravilimaSvakogPunjenja()
        Dim oznaka As String = Nothing
        Assert.False(EDokumentProvjeriPorez(3, glavna, oznaka))
        Assert.Equal("E", oznaka)
        Assert.True(EDokumentProvjeriPorez(4, glavna, oznaka))
        Assert.False(EDokumentProvjeriPorez(5, glavna, oznaka))
        Assert.Equal("", oznaka)

        ' The plain fill refuses E without a reason, AE and an empty category, while the advance
        ' fill below accepts AE as HR:AE and still refuses the other two.
        Assert.False(EDokumentPopuniPorez(stavka, 3, glavna))
        Assert.False(EDokumentPopuniPorez(stavka, 4, glavna))
        Assert.False(EDokumentPopuniPorez(stavka, 5, glavna))
        Assert.False(EAvansDokumentPopuniPorez(stavka, 3, True, glavna))
        Assert.True(EAvansDokumentPopuniPorez(stavka, 4, True, glavna))
        Assert.Equal("HR:AE", stavka("CategoryName").ToString())
        Assert.False(EAvansDokumentPopuniPorez(stavka, 5, True, glavna))
    End Sub

    <Fact>
    Public Sub GTIN_IzKoloneIzOpcijaSamoZaArtikle()
        kOpcijeTvrtka = New Tipovi.OpcijeTvrtka With {.eRacuniEANArtikliKolona = "EAN"}
        Dim ispis As New DataTable()
        ispis.Columns.Add("artikal", GetType(String))
        ispis.Columns.Add("EAN", GetType(String))
        Dim artikl As DataRow = ispis.Rows.Add("0", "3850000000011")
        Dim usluga As DataRow = ispis.Rows.Add("1", "3850000000028")
        Dim ostalo As DataRow = ispis.Rows.Add("2", "3850000000035")
        Assert.Equal({"3850000000011", "3850000000028", ""},
                     {artikl, usluga, ostalo}.Select(Function(r)
                                                         ' Values come from the column named by
                                                         ' eRacuniEANArtikliKolona: rows with artikal 0 and 1
                                                         ' get their EAN, 2 gets an empty string, and a
                                                         ' missing column also gives an empty string.
                                                         EDokumentPopuniGTIN(stavka, r, kOpcijeTvrtka)
                                                         Return stavka("GTIN").ToString()
                                                     End Function))
        kOpcijeTvrtka.eRacuniEANArtikliKolona = "NEMA"
        EDokumentPopuniGTIN(stavka, artikl, kOpcijeTvrtka)
        Assert.Equal("", stavka("GTIN").ToString())
    End Sub

End Class
