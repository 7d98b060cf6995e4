''' <summary>
''' The sent e-invoices as the ERP shows them. ERacuniSlanjeRacuna adds or updates a row of
''' TablicaDokumenti for each send it records in the ERacuni table; ID is that table's rowid.
''' </summary>
Public Class ERacuni

    Public Property TablicaDokumenti As DataTable

    Public Sub New()
        TablicaDokumenti = New DataTable("ERacuni")
        With TablicaDokumenti.Columns
            .Add("ID", GetType(Long))
            .Add("IDDokument", GetType(Integer))
            .Add("VrstaDokumenta", GetType(Integer))
            .Add("StatusDokumenta", GetType(Integer))
            .Add("CopyIndicator", GetType(Integer))
            .Add("DatumObrade", GetType(Date))
            .Add("DatumDokumenta", GetType(Date))
            .Add("Iznos", GetType(Decimal))
            For Each naziv As String In {"NAZIV_SENDER", "OIB_SENDER", "MAIL_SENDER", "NAZIV_PRIMATELJ", "OIB_PRIMATELJ", "MAIL_PRIMATELJ",
                                         "BROJ_RACUNA", "DATUM_RACUNA", "VRIJEME_RACUNA", "FILE_NAME", "ElectronicID", "Valuta",
                                         "KolonaNaziv", "KolonaOIB", "KolonaMail"}
                .Add(naziv, GetType(String))
            Next
        End With
    End Sub

End Class
