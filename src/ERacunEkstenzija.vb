' Holds the extra e-invoice fields of one document in an ERacunEkstenzijaModel and moves them
' between the SQLite table ERacuniDodatno, an optional DataRow and any listener bound through
' PropertyChanged. A document is identified by the pair VrstaDokument and IDDokument. The
' constructor fills the model from the DataRow when one is given. Otherwise it reads from the
' database, but only when both keys are non-negative. Spremi replaces the table row and, if that
' succeeds, copies the model into the DataRow. Change events raised by the model are re-raised by
' this object under the same property name.
Imports System.ComponentModel
Imports System.Data.SQLite
#Region "Ekstenzija veza eRačun"
Public Class ERacunEkstenzija
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Single store for every field value. The wrapper properties read and write it directly. The
    ''' constructor subscribes only to the model it creates itself, and the setter below attaches no
    ''' handler.
    ''' </summary>
    Private _Model As ERacunEkstenzijaModel
    Private _ConnString As String
    ''' <summary>
    ''' -1 means no document. The constructor queries the database only when this and _VrstaDokument
    ''' are both above -1.
    ''' </summary>
    Private _IDDokument As Integer = -1
    ''' <summary>
    ''' Optional in-memory row that mirrors the stored fields. When it is present, the constructor
    ''' reads from it instead of the database, and a successful Spremi writes the model back into
    ''' it.
    ''' </summary>
    Private _redak As DataRow
    Private _VrstaDokument As Integer = -1
    ''' <summary>
    ''' Keys and Redak are assigned before the model exists, because Popuni and PopuniDataRow read
    ''' them. The handler is attached before any model field is set, so a change notification from
    ''' the loads below is forwarded. When a row is passed, the database is not read even if both
    ''' keys are valid.
    ''' </summary>
    Sub New(ByVal m_conn_string As String, ByVal m_vrsta_dokument As Integer, ByVal m_id_dokument As Integer,
            Optional ByVal m_redak As DataRow = Nothing)
        ConnString = m_conn_string
        VrstaDokument = m_vrsta_dokument
        IDDokument = m_id_dokument
        Redak = m_redak
        Model = New ERacunEkstenzijaModel()
        AddHandler Model.PropertyChanged, AddressOf fModel_PropertyChanged
        ' The model starts without a date. Only a load that finds a non-empty RefDatum sets this
        ' back to True.
        Model.DatumImaValue = False
        If Redak Is Nothing Then
            If IDDokument > -1 AndAlso VrstaDokument > -1 Then
                Popuni()
            End If
        Else
            PopuniDataRow()
        End If


    End Sub
    Public Property Model As ERacunEkstenzijaModel
        Get
            Return _Model
        End Get
        Set(ByVal value As ERacunEkstenzijaModel)
            _Model = value
        End Set
    End Property
    Private Property ConnString As String
        Get
            Return _ConnString
        End Get
        Set(ByVal value As String)
            _ConnString = value
        End Set
    End Property
    Public Property IDDokument As Integer
        Get
            Return _IDDokument
        End Get
        Set(ByVal value As Integer)
            _IDDokument = value
        End Set
    End Property
    Public Property Redak As DataRow
        Get
            Return _redak
        End Get
        Set(ByVal value As DataRow)
            _redak = value
        End Set
    End Property
    ''' <summary>
    ''' This and the plain pass-through properties up to ProfileID raise no event of their own. Any
    ''' notification for them comes only from the model through fModel_PropertyChanged.
    ''' </summary>
    Public Property SifraFina As String
        Get
            Return Model.SifraFina
        End Get
        Set(ByVal value As String)
            Model.SifraFina = value
        End Set
    End Property
    Public Property VrstaDokument As Integer
        Get
            Return _VrstaDokument
        End Get
        Set(ByVal value As Integer)
            _VrstaDokument = value
        End Set
    End Property
    Public Property ReferencaNarudzbenica As String
        Get
            Return Model.ReferencaNarudzbenica
        End Get
        Set(ByVal value As String)
            Model.ReferencaNarudzbenica = value
        End Set
    End Property
    Public Property ReferencaOtpremnica As String
        Get
            Return Model.ReferencaOtpremnica
        End Get
        Set(ByVal value As String)
            Model.ReferencaOtpremnica = value
        End Set
    End Property
    Public Property ReferencaPonuda As String
        Get
            Return Model.ReferencaPonuda
        End Get
        Set(ByVal value As String)
            Model.ReferencaPonuda = value


        End Set
    End Property
    Public Property ReferencaUgovor As String
        Get
            Return Model.ReferencaUgovor
        End Get
        Set(ByVal value As String)
            Model.ReferencaUgovor = value
        End Set
    End Property
    Public Property ReferencaPrimka As String
        Get
            Return Model.ReferencaPrimka
        End Get
        Set(ByVal value As String)
            Model.ReferencaPrimka = value
        End Set
    End Property
    Public Property ReferencaKupac As String
        Get
            Return Model.ReferencaKupac
        End Get
        Set(ByVal value As String)
            Model.ReferencaKupac = value
        End Set
    End Property
    Public Property ReferencaProjekt As String
        Get
            Return Model.ReferencaProjekt
        End Get
        Set(ByVal value As String)
            Model.ReferencaProjekt = value
        End Set
    End Property
    Public Property DeliveryID As String
        Get
            Return Model.DeliveryID
        End Get
        Set(ByVal value As String)
            Model.DeliveryID = value
        End Set
    End Property
    Public Property DeliveryCity As String
        Get
            Return Model.DeliveryCity
        End Get
        Set(ByVal value As String)
            Model.DeliveryCity = value
        End Set
    End Property
    Public Property DeliveryAdress As String
        Get
            Return Model.DeliveryAdress
        End Get
        Set(ByVal value As String)
            Model.DeliveryAdress = value
        End Set
    End Property
    Public Property ProfileID As String
        Get
            Return Model.ProfileID
        End Get
        Set(ByVal value As String)
            Model.ProfileID = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the plain pass-throughs, this and the three setters below also raise PropertyChanged
    ''' themselves. If the model raises for the same name, listeners receive the notification twice.
    ''' </summary>
    Public Property InvoiceTypeCode As Integer
        Get
            Return Model.InvoiceTypeCode
        End Get
        Set(ByVal value As Integer)
            Model.InvoiceTypeCode = value
            NotifyPropertyChanged("InvoiceTypeCode")
        End Set
    End Property
    Public Property Datum As Date
        Get
            Return Model.Datum
        End Get
        Set(ByVal value As Date)
            Model.Datum = value
            NotifyPropertyChanged("Datum")
        End Set
    End Property
    Public Property DatumImaValue As Boolean
        Get
            Return Model.DatumImaValue
        End Get
        Set(ByVal value As Boolean)
            Model.DatumImaValue = value
            NotifyPropertyChanged("DatumImaValue")
        End Set
    End Property
    Public Property HRObracunPDVPoNaplati As String
        Get
            Return Model.HRObracunPDVPoNaplati
        End Get
        Set(ByVal value As String)
            Model.HRObracunPDVPoNaplati = value
            NotifyPropertyChanged("HRObracunPDVPoNaplati")
        End Set
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public so callers can force a refresh. Every event is raised with this wrapper as sender,
    ''' never the model.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Loads the first row matching both keys into the model. If no row matches, nothing is
    ''' assigned and the model keeps whatever values it already had.
    ''' </summary>
    Public Sub Popuni()
        Using conn_eRacun As New SQLiteConnection(_ConnString)

            Try
                conn_eRacun.Open()
                Dim cmd_eRacun As New SQLiteCommand("SELECT RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, InvoiceTypeCode, HRObracunPDVPoNaplati FROM ERacuniDodatno WHERE IDDokument = @IDDokument AND VrstaDokument=@VrstaDokument", conn_eRacun)
                cmd_eRacun.Parameters.AddWithValue("@IDDokument", Me.IDDokument)
                cmd_eRacun.Parameters.AddWithValue("@VrstaDokument", Me.VrstaDokument)
                Dim reader_eRacun As SQLiteDataReader = cmd_eRacun.ExecuteReader(CommandBehavior.Default)
                If reader_eRacun.Read Then
                    Me.Model.ReferencaNarudzbenica = reader_eRacun.Item("RefNarudzbenica").ToString
                    Me.Model.ReferencaOtpremnica = reader_eRacun.Item("RefOtpremnica").ToString
                    Me.Model.ReferencaPonuda = reader_eRacun.Item("RefPonuda").ToString
                    Me.Model.ReferencaUgovor = reader_eRacun.Item("RefUgovor").ToString
                    Me.Model.ReferencaPrimka = reader_eRacun.Item("RefPrimka").ToString
                    Me.Model.ReferencaProjekt = reader_eRacun.Item("RefProjekt").ToString
                    Me.Model.ReferencaKupac = reader_eRacun.Item("RefKupac").ToString
                    Me.Model.SifraFina = reader_eRacun.Item("SifraFina").ToString
                    Me.Model.DeliveryID = reader_eRacun.Item("DeliveryID").ToString
                    Me.Model.DeliveryCity = reader_eRacun.Item("DeliveryCity").ToString
                    Me.Model.DeliveryAdress = reader_eRacun.Item("DeliveryAdress").ToString
                    ' A NULL or empty ProfileID in the table becomes "P1" in the model.
                    If Not IsDBNull(reader_eRacun.Item("ProfileID")) AndAlso reader_eRacun.Item("ProfileID").ToString.Length > 0 Then
                        Me.Model.ProfileID = reader_eRacun.Item("ProfileID").ToString
                    Else
                        Me.Model.ProfileID = "P1"
                    End If
                    ' Accepts both numbers and numeric text, since Spremi stores this column as a
                    ' string. For example, "380" gives 380, while NULL or "abc" falls back to 380.
                    If Not IsDBNull(reader_eRacun.Item("InvoiceTypeCode")) AndAlso IsNumeric(reader_eRacun.Item("InvoiceTypeCode")) Then
                        Me.Model.InvoiceTypeCode = CInt(reader_eRacun.Item("InvoiceTypeCode"))
                    Else
                        Me.Model.InvoiceTypeCode = 380
                    End If
                    ' DBNull.ToString is empty, so a NULL date leaves DatumImaValue False. Text
                    ' that CDate cannot parse throws, and the catch below reports it, leaving the
                    ' remaining fields unassigned.
                    If reader_eRacun.Item("RefDatum").ToString.Length > 0 Then
                        Me.Model.Datum = CDate(reader_eRacun.Item("RefDatum"))
                        Me.Model.DatumImaValue = True
                    Else
                        Me.Model.Datum = Nothing
                        Me.Model.DatumImaValue = False
                    End If

                    ' An empty stored value falls back to the company-wide setting in
                    ' kOpcijeTvrtka rather than staying empty.
                    If reader_eRacun.Item("HRObracunPDVPoNaplati").ToString.Length > 0 Then
                        Me.Model.HRObracunPDVPoNaplati = reader_eRacun.Item("HRObracunPDVPoNaplati").ToString
                    Else
                        Me.Model.HRObracunPDVPoNaplati = kOpcijeTvrtka.HRObracunPDVPoNaplati
                    End If
                    'Ako objekt redak postoji spremi u redak vrijednosti koje je našao u bazi
                    If Me.Redak IsNot Nothing Then
                        ' Copies the raw reader values, not the model's, into columns of the same
                        ' name, and skips names the table lacks. So a NULL ProfileID stays DBNull
                        ' in the row while the model holds "P1".
                        For x As Integer = 0 To reader_eRacun.FieldCount - 1
                            If Me.Redak.Table.Columns.Contains(reader_eRacun.GetName(x)) Then
                                Me.Redak(reader_eRacun.GetName(x)) = reader_eRacun.Item(x)
                            End If
                        Next
                    End If
                End If
                reader_eRacun.Close()
            Catch ex As Exception
                ' Failures from opening, querying or conversion are shown to the user and not
                ' rethrown. Model fields assigned before the failure keep their new values.
                MsgBox("Došlo je do greške kod popunjavanja podataka !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                conn_eRacun.Close()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Saves by deleting the document's existing row and inserting a fresh one in a single command
    ''' text, so every column is rewritten. Returns True when the command reports affected rows. On
    ''' failure it returns False and leaves the DataRow untouched.
    ''' </summary>
    Public Function Spremi() As Boolean
        Dim ret As Boolean
        Using conn_eRacun As New SQLiteConnection(_ConnString)
            Try
                conn_eRacun.Open()
                Dim cmd_eRacun As New SQLiteCommand("DELETE FROM ERacuniDodatno WHERE IDDokument = @IDDokument AND VrstaDokument = @VrstaDokument;" +
                "INSERT INTO ERacuniDodatno  (RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, " +
                "SifraFina, IDDokument, VrstaDokument, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, InvoiceTypeCode, HRObracunPDVPoNaplati) " +
                "VALUES (@RefNarudzbenica, @RefOtpremnica, @RefPonuda, @RefUgovor, @RefPrimka, @RefProjekt, @RefKupac, @RefDatum, " +
                "@SifraFina, @IDDokument, @VrstaDokument, @DeliveryID, @DeliveryCity, @DeliveryAdress, @ProfileID, @InvoiceTypeCode, @HRObracunPDVPoNaplati)", conn_eRacun)
                ' AddWithValue binds by name, so the order of these calls need not follow the
                ' column order of the INSERT.
                cmd_eRacun.Parameters.AddWithValue("@IDDokument", Me.IDDokument)
                cmd_eRacun.Parameters.AddWithValue("@VrstaDokument", Me.VrstaDokument)
                cmd_eRacun.Parameters.AddWithValue("@RefNarudzbenica", Me.Model.ReferencaNarudzbenica)
                cmd_eRacun.Parameters.AddWithValue("@RefOtpremnica", Me.Model.ReferencaOtpremnica)
                cmd_eRacun.Parameters.AddWithValue("@RefPonuda", Me.Model.ReferencaPonuda)
                cmd_eRacun.Parameters.AddWithValue("@RefUgovor", Me.Model.ReferencaUgovor)
                cmd_eRacun.Parameters.AddWithValue("@RefPrimka", Me.Model.ReferencaPrimka)
                cmd_eRacun.Parameters.AddWithValue("@RefProjekt", Me.Model.ReferencaProjekt)
                cmd_eRacun.Parameters.AddWithValue("@RefKupac", Me.Model.ReferencaKupac)
                cmd_eRacun.Parameters.AddWithValue("@SifraFina", Me.Model.SifraFina)
                ' The Datum value is ignored unless DatumImaValue is True. Without a date,
                ' RefDatum is stored as NULL, which Popuni reads back as "no date".
                If Me.Model.DatumImaValue Then
                    cmd_eRacun.Parameters.AddWithValue("@RefDatum", Me.Model.Datum)
                Else
                    cmd_eRacun.Parameters.AddWithValue("@RefDatum", DBNull.Value)
                End If
                cmd_eRacun.Parameters.AddWithValue("@DeliveryID", Me.Model.DeliveryID)
                cmd_eRacun.Parameters.AddWithValue("@DeliveryCity", Me.Model.DeliveryCity)
                cmd_eRacun.Parameters.AddWithValue("@DeliveryAdress", Me.Model.DeliveryAdress)
                cmd_eRacun.Parameters.AddWithValue("@ProfileID", Me.Model.ProfileID)
                ' Stored as text. Popuni and PopuniDataRow convert it back through IsNumeric and
                ' CInt.
                cmd_eRacun.Parameters.AddWithValue("@InvoiceTypeCode", Me.Model.InvoiceTypeCode.ToString)
                cmd_eRacun.Parameters.AddWithValue("@HRObracunPDVPoNaplati", Me.Model.HRObracunPDVPoNaplati)

                ' The count includes rows touched by both statements. The first save of a document
                ' deletes nothing but still inserts one row, so it returns True.
                ret = cmd_eRacun.ExecuteNonQuery > 0
            Catch ex As Exception
                ' Ensures the DataRow step after the Using block is skipped when the database
                ' write failed.
                ret = False
                MsgBox("Došlo je do greške kod popunjavanja podataka !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                conn_eRacun.Close()
            End Try
        End Using
        'U drugom koraku spremi data red (ukoliko on postoji)
        If ret AndAlso Redak IsNot Nothing Then
            ' Runs outside the Try, so an exception from SpremiDataRow, such as a missing column,
            ' propagates to the caller of Spremi instead of being shown in a message box.
            SpremiDataRow()
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Resets the model to defaults that mostly match the fallbacks in Popuni: ProfileID becomes
    ''' "P1" and InvoiceTypeCode becomes 380. HRObracunPDVPoNaplati becomes empty, not the company
    ''' setting. SifraFina and the stored Datum value are left unchanged. No Return is given, so the
    ''' result is always 0.
    ''' </summary>
    Public Function Cisti() As Byte
        Model.ReferencaNarudzbenica = String.Empty
        Model.ReferencaOtpremnica = String.Empty
        Model.ReferencaPonuda = String.Empty
        Model.ReferencaUgovor = String.Empty
        Model.ReferencaPrimka = String.Empty
        Model.ReferencaProjekt = String.Empty
        Model.ReferencaKupac = String.Empty
        Model.DatumImaValue = False
        Model.DeliveryID = String.Empty
        Model.DeliveryCity = String.Empty
        Model.DeliveryAdress = String.Empty
        Model.ProfileID = "P1"
        Model.InvoiceTypeCode = 380
        Model.HRObracunPDVPoNaplati = String.Empty
    End Function
    ''' <summary>
    ''' Fills the model from Redak instead of the database. The row must have every column read
    ''' below. A missing column or a failed conversion stops the copy and is shown in a message box,
    ''' leaving earlier fields already set and later ones unchanged.
    ''' </summary>
    Public Function PopuniDataRow() As Byte
        If Redak IsNot Nothing Then
            Try
                Me.Model.ReferencaNarudzbenica = Redak("RefNarudzbenica").ToString
                Me.Model.ReferencaOtpremnica = Redak("RefOtpremnica").ToString
                Me.Model.ReferencaPonuda = Redak("RefPonuda").ToString
                Me.Model.ReferencaUgovor = Redak("RefUgovor").ToString
                Me.Model.ReferencaPrimka = Redak("RefPrimka").ToString
                Me.Model.ReferencaProjekt = Redak("RefProjekt").ToString
                Me.Model.ReferencaKupac = Redak("RefKupac").ToString
                Me.Model.SifraFina = Redak("SifraFina").ToString
                Me.Model.DeliveryID = Redak("DeliveryID").ToString
                Me.Model.DeliveryCity = Redak("DeliveryCity").ToString
                Me.Model.DeliveryAdress = Redak("DeliveryAdress").ToString
                ' Copied as-is, without the "P1" fallback Popuni applies, so a DBNull here leaves
                ' ProfileID empty.
                Me.Model.ProfileID = Redak("ProfileID").ToString
                ' Same conversion rule as Popuni: a non-numeric or NULL value becomes 380.
                If Not IsDBNull(Redak("InvoiceTypeCode")) AndAlso IsNumeric(Redak("InvoiceTypeCode")) Then
                    Me.Model.InvoiceTypeCode = CInt(Redak("InvoiceTypeCode"))
                Else
                    Me.Model.InvoiceTypeCode = 380
                End If
                ' A DBNull or empty cell clears the date flag. DatumImaValue therefore depends on
                ' the row's content, not on whether Datum holds a value.
                If Redak("RefDatum").ToString.Length > 0 Then
                    Me.Model.Datum = CDate(Redak("RefDatum"))
                    Me.Model.DatumImaValue = True
                Else
                    Me.Model.Datum = Nothing
                    Me.Model.DatumImaValue = False
                End If
                ' Same fallback to the company-wide setting as Popuni when the row's value is
                ' empty.
                If Redak("HRObracunPDVPoNaplati").ToString.Length > 0 Then
                    Me.Model.HRObracunPDVPoNaplati = Redak("HRObracunPDVPoNaplati").ToString
                Else
                    Me.Model.HRObracunPDVPoNaplati = kOpcijeTvrtka.HRObracunPDVPoNaplati
                End If
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja podataka !" & vbNewLine & "Opis greške : " & ex.Message)
            End Try

        End If
        ' Always returns 0, whether or not Redak was present or the copy succeeded.
        Return 0
    End Function
    ''' <summary>
    ''' Writes every model field into Redak, the inverse of PopuniDataRow. Returns False only when
    ''' there is no row. There is no Try, so a missing column or a column type conflict throws to
    ''' the caller.
    ''' </summary>
    Public Function SpremiDataRow() As Boolean
        Dim ret As Boolean = True
        If Redak IsNot Nothing Then
            Redak("RefNarudzbenica") = Me.Model.ReferencaNarudzbenica
            Redak("RefOtpremnica") = Me.Model.ReferencaOtpremnica
            Redak("RefPonuda") = Me.Model.ReferencaPonuda
            Redak("RefUgovor") = Me.Model.ReferencaUgovor
            Redak("RefPrimka") = Me.Model.ReferencaPrimka
            Redak("RefProjekt") = Me.Model.ReferencaProjekt
            Redak("RefKupac") = Me.Model.ReferencaKupac
            Redak("SifraFina") = Me.Model.SifraFina
            Redak("DeliveryID") = Me.Model.DeliveryID
            Redak("DeliveryCity") = Me.Model.DeliveryCity
            Redak("DeliveryAdress") = Me.Model.DeliveryAdress
            Redak("ProfileID") = Me.Model.ProfileID
            ' Written as an Integer, whereas Spremi sends the same value to the database as text.
            Redak("InvoiceTypeCode") = Me.Model.InvoiceTypeCode
            If Me.Model.DatumImaValue Then
                ' Datum is written only when the flag is set. Otherwise the cell becomes DBNull,
                ' so PopuniDataRow later reads "no date" back from it.
                Redak("RefDatum") = Me.Model.Datum
            Else
                Redak("RefDatum") = DBNull.Value
            End If
            Redak("HRObracunPDVPoNaplati") = Me.Model.HRObracunPDVPoNaplati
        Else
            ret = False
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Re-raises each model change under the same property name, with this wrapper as sender, so
    ''' bindings on the wrapper also see changes made directly on Model.
    ''' </summary>
    Private Sub fModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged(e.PropertyName)
    End Sub
End Class
#End Region
