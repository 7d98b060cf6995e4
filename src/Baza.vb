Namespace Global.Baza

    ''' <summary>
    ''' The ERP's master data, filled by the caller: units (Naziv, XMLOznaka as the UN/ECE code),
    ''' taxes (ID, XMLOznaka as the VAT category, StopaUkupno, XMLReason) and operators (ID, OIB).
    ''' </summary>
    Public Class Glavna
        Public Property TablaMjere As DataTable
        Public Property TablaPorezi As DataTable
        Public Property TablaOperateri As DataTable

        Public Sub New()
            TablaMjere = New DataTable("Mjere")
            TablaMjere.Columns.Add("Naziv", GetType(String))
            TablaMjere.Columns.Add("XMLOznaka", GetType(String))
            TablaPorezi = New DataTable("Porezi")
            With TablaPorezi.Columns
                .Add("ID", GetType(Integer))
                .Add("XMLOznaka", GetType(String))
                .Add("StopaUkupno", GetType(Decimal))
                .Add("XMLReason", GetType(String))
            End With
            TablaOperateri = New DataTable("Operateri")
            TablaOperateri.Columns.Add("ID", GetType(Integer))
            TablaOperateri.Columns.Add("OIB", GetType(String))
        End Sub

        ''' <summary>
        ''' The OIB of the operator with that ID, or String.Empty when there is none.
        ''' </summary>
        Public Function Operater_DajOIB(id As Integer) As String
            Dim redovi() As DataRow = TablaOperateri.Select("ID = " & id.ToString)
            If redovi.Length = 0 Then Return String.Empty
            Return redovi(0)("OIB").ToString
        End Function
    End Class

    Public Class Printanje
    End Class

End Namespace
