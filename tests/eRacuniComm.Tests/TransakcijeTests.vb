''' <summary>
''' Checks the transaction filter and list handling of EplatiGetTransactionsExtension against three
''' fixed rows. Filtrirano sets FilterString, applies TranasakcijeFilterString() as a DataView
''' RowFilter and returns the matching transactionIds. The tests cover text found in several
''' columns, literal handling of special characters, and that ClearLists empties the existing lists.
''' They also check that FilterStringChanged fires on every assignment.
''' </summary>
Public Class TransakcijeTests

    Private ReadOnly transakcije As New EplatiGetTransactionsExtension()

    Private Function Filtrirano(tekst As String) As String()
        transakcije.FilterString = tekst
        Dim pogled As New DataView(transakcije.Transactions) With {.RowFilter = transakcije.TranasakcijeFilterString()}
        Return pogled.Cast(Of DataRowView).Select(Function(r) r("transactionId").ToString()).ToArray()
    End Function

    Public Sub New()
        With transakcije.Transactions
            ' t1 holds an apostrophe and a percent sign. t2 carries an extra value, "HR00 1-2026",
            ' that no other row has.
            .Rows.Add("HR01", "t1", Nothing, Nothing, New Date(2026, 12, 1), New Date(2026, 12, 1), 1234.5D, "EUR", "O'Brien Ltd", "HR22", "Popust 50% na račun")
            .Rows.Add("HR01", "t2", Nothing, Nothing, New Date(2026, 12, 2), New Date(2026, 12, 2), 50D, "EUR", "Kupac d.o.o.", "HR33", "Plaćeno 50 EUR", "HR00 1-2026")
            .Rows.Add("HR01", "t3", Nothing, Nothing, New Date(2026, 11, 3), New Date(2026, 11, 3), 7D, "EUR", "Obrien", "HR44", "Uplata")
        End With
    End Sub

    <Fact>
    Public Sub TranasakcijeFilterString_ZadrzavaRetkeKojiSadrzeTekst()
        Assert.Equal({"t2"}, Filtrirano("kupac"))
        Assert.Equal({"t2"}, Filtrirano("1-2026"))
        Assert.Equal({"t2", "t3"}, Filtrirano("HR33").Concat(Filtrirano("HR44")))
        Assert.Equal({"t1"}, Filtrirano("1234"))
        ' "11" matches only t3, whose November dates are its only values containing "11".
        Assert.Equal({"t3"}, Filtrirano("11"))
    End Sub

    <Fact>
    Public Sub TranasakcijeFilterString_ZnakoviDoslovnoPrazanSve()
        Assert.Equal({"t1"}, Filtrirano("50%"))
        Assert.Equal({"t1"}, Filtrirano("O'Brien"))
        ' "*50" matches nothing, so the asterisk is taken literally and not as a wildcard.
        Assert.Empty(Filtrirano("*50"))
        Assert.Equal({"t1", "t2", "t3"}, Filtrirano(""))
    End Sub

    <Fact>
    Public Sub ClearLists_PrazniIsteListe_FilterStringJavljaPromjenu()
        Dim fakture As List(Of Integer) = transakcije.ListaFaktura
        fakture.Add(1)
        transakcije.ListaAvans.Add(2)
        transakcije.ClearLists()
        ' The list reference was taken before ClearLists, so the same list instance was emptied
        ' and not replaced.
        Assert.Empty(fakture)
        Assert.Empty(transakcije.ListaAvans)

        Dim promjene As Integer = 0
        AddHandler transakcije.FilterStringChanged, Sub() promjene += 1
        transakcije.FilterString = "x"
        transakcije.FilterString = "x"
        ' Assigning "x" twice raises the event both times, even though the value did not change.
        Assert.Equal(2, promjene)
    End Sub

End Class
