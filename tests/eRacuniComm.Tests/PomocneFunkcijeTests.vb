Imports System.IO

Public Class PomocneFunkcijeTests

    <Fact>
    Public Sub TekstualnePomocneFunkcije()
        ' Escapes <, >, & and double quotes but leaves the apostrophe as it is, and Nothing gives
        ' an empty string.
        Assert.Equal("a&lt;b&gt; &amp; &quot;c&quot; 'd'", FormatXml("a<b> & ""c"" 'd'"))
        Assert.Equal("", FormatXml(Nothing))
        Assert.Equal("Ilica 1, 10000 Zagreb &amp; okolica", TDUAdresaOneLine("Ilica 1", "10000", "Zagreb & okolica"))

        ' Builds a bracketed, comma-separated list either from ids or from one column of the given
        ' rows.
        Assert.Equal("(3,7,9)", DajIndexiSqlIn({3, 7, 9}))
        Assert.Equal("()", DajIndexiSqlIn({}))
        Dim tablica As New DataTable()
        tablica.Columns.Add("ID", GetType(Integer))
        Assert.Equal("(4,5)", DajDataRowsSqlIn({tablica.Rows.Add(4), tablica.Rows.Add(5)}, "ID"))
        Assert.Equal("()", DajDataRowsSqlIn({}, "ID"))

        ' Trims the text, then splits at the last word; with no house number the whole text is the
        ' street and the number is empty, and Nothing gives empty.
        Assert.Equal("Street Name", DajAdresaSubstring(" Street Name 12 ", True))
        Assert.Equal("12", DajAdresaSubstring("Street Name 12", False))
        Assert.Equal("Ilica", DajAdresaSubstring("Ilica", True))
        Assert.Equal("", DajAdresaSubstring("Ilica", False))
        Assert.Equal("", DajAdresaSubstring(Nothing, True))

        Assert.Equal({"VEL.RAČUN", "MAL.RAČUN", "AVANS", ""}, {1, 2, 3, 4}.Select(Function(v) VrstaDokumentString(v)))
        ' Matching uses the exact lower-case extension with its dot: .tar.gz maps to x-tar, while
        ' .PDF and pdf fall back to octet-stream.
        Assert.Equal({"application/pdf", "application/x-tar", "application/octet-stream", "application/octet-stream"},
                     {".pdf", ".tar.gz", ".PDF", "pdf"}.Select(Function(e) DajMimeType(e)))
        Assert.Equal("a_b_c.pdf", SanitizeFileName("a/b:c.pdf"))
    End Sub

    <Fact>
    Public Sub DajFileBase64_SadrzajIliPrazno()
        Dim datoteka As String = Path.Combine(Path.GetTempPath(), "base64-" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(datoteka, "eRačun")
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(datoteka)), DajFileBase64(datoteka))
        ' A missing file gives an empty string instead of an exception.
        Assert.Equal("", DajFileBase64(datoteka & ".nema"))
    End Sub

End Class
