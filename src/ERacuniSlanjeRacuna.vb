' Sends an invoice XML payload through one of several e-invoice providers using the
' ERacunConnector library, and records each accepted send in the local SQLite table ERacuni. Both
' constructors build three in-memory DataTables linked by IDDokument: outgoing documents, their
' tax summaries and their line items. PopuniDodatno copies extra reference fields from
' ERacuniDodatno onto the document rows. SaljiXMLInvoiceAsync sends one payload, and when the
' provider returns an electronic ID it calls DodajRedakRacun. That method writes the database row,
' mirrors it into the ERacuni object given to the constructor and marks the source row as sent.
' GetApiKeyAsync asks a provider for an API key from a username and password.
Imports System.Data.SQLite
Imports ERacunConnector
Imports ERacunConnector.Models
Imports Newtonsoft.Json.Linq

Public Class ERacuniSlanjeRacuna

    ''' <summary>
    ''' One row per document to send. Its RBR column is the key DodajRedakRacun uses to find the row
    ''' and set POSLANO after a successful send.
    ''' </summary>
    Public Property TablicaDokumenti As DataTable
    ''' <summary>
    ''' Optional; the parameterless constructor leaves it Nothing, and DodajRedakRacun then writes
    ''' only to SQLite and skips the in-memory mirror.
    ''' </summary>
    Dim eRacunBaza As ERacuni
    ''' <summary>
    ''' Reset to Nothing at the start of every SaljiXMLInvoiceAsync call and returned by it, so
    ''' callers can read the last result here as well.
    ''' </summary>
    Public Property SendResponse As SendInvoiceResult
    Public Property TablicaPorezi As DataTable
    Public Property TablicaArtikli As DataTable
    ''' <summary>
    ''' Column names defined here must match the names DodajRedakRacun reads and the names
    ''' PopuniDodatno copies from ERacuniDodatno. A missing name throws in DodajRedakRacun but is
    ''' silently skipped in PopuniDodatno.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaDokumenti = New DataTable("Dokumenti")
        With _TablicaDokumenti.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("NAZIV_SENDER", GetType(String))
            .Add("OIB_SENDER", GetType(String))
            .Add("MAIL_SENDER", GetType(String))
            .Add("NAZIV_PRIMATELJ", GetType(String))
            .Add("OIB_PRIMATELJ", GetType(String))
            .Add("MAIL_PRIMATELJ", GetType(String))
            .Add("SifraFina", GetType(String))
            .Add("BROJ_RACUNA", GetType(String))
            .Add("DATUM_RACUNA", GetType(String))
            .Add("VRIJEME_RACUNA", GetType(String))
            .Add("FILE_NAME", GetType(String))
            .Add("FULL_FILE_NAME", GetType(String))
            .Add("MODEL", GetType(String))
            .Add("POZIV_NA_BROJ", GetType(String))
            .Add("VALUTA", GetType(String))
            .Add("DATUM_PLACANJA", GetType(String))
            .Add("DATUM_OTPREME", GetType(String))
            .Add("ADRESA_PRIMATELJ", GetType(String))
            .Add("GLN_PRIMATELJ", GetType(String))
            .Add("SJEDISTE_PRIMATELJ", GetType(String))
            .Add("POSTA_PRIMATELJ", GetType(String))
            .Add("POPUST", GetType(Decimal))
            .Add("IZNOS_BEZ_POREZA", GetType(Decimal))
            .Add("IZNOS_POREZA", GetType(Decimal))
            .Add("IZNOS_UKUPNO", GetType(Decimal))
            .Add("KOMENTAR", GetType(String))
            .Add("KONTAKT_PRIMATELJ", GetType(String))
            .Add("RefNarudzbenica", GetType(String))
            .Add("RefOtpremnica", GetType(String))
            .Add("RefPonuda", GetType(String))
            .Add("RefUgovor", GetType(String))
            .Add("RefPrimka", GetType(String))
            .Add("RefProjekt", GetType(String))
            .Add("RefKupac", GetType(String))
            .Add("RefDatum", GetType(String))
            .Add("DeliveryID", GetType(String))
            .Add("DeliveryCity", GetType(String))
            .Add("DeliveryAdress", GetType(String))
            .Add("ProfileID", GetType(String))
            .Add("InvoiceTypeCode", GetType(String))
            .Add("HRObracunPDVPoNaplati", GetType(String))
            .Add("ElectronicID", GetType(String))
            .Add("Privitci", GetType(String))
            .Add("POSLANO", GetType(Integer))
            .Add("Vrsta", GetType(String))
            ' Non-null with default 0, so every new row starts as not sent until DodajRedakRacun
            ' sets it to 1.
            .Item("POSLANO").AllowDBNull = False
            .Item("POSLANO").DefaultValue = 0
            ' Auto-increment gives each row a unique number even when the same IDDokument appears
            ' under different Vrsta values; lookups that must hit exactly one row use it.
            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
            .Add("StariElectronicID", GetType(String))
            .Add("OperaterNaziv", GetType(String))
            .Add("OperaterOIB", GetType(String))
            .Add("IDOperater", GetType(Integer))
            ' The four amounts are non-null with default 0, so the computed column below never
            ' sees DBNull from an unfilled amount.
            .Item("POPUST").AllowDBNull = False
            .Item("IZNOS_BEZ_POREZA").AllowDBNull = False
            .Item("IZNOS_POREZA").AllowDBNull = False
            .Item("IZNOS_UKUPNO").AllowDBNull = False
            .Item("POPUST").DefaultValue = 0
            .Item("IZNOS_BEZ_POREZA").DefaultValue = 0
            .Item("IZNOS_POREZA").DefaultValue = 0
            .Item("IZNOS_UKUPNO").DefaultValue = 0
            ' Computed, read-only expression column: with IZNOS_BEZ_POREZA 100 and POPUST 10 it
            ' yields 110.
            .Add("IZNOS_BEZ_POREZA_I_POPUSTA", GetType(Decimal), "IZNOS_BEZ_POREZA + POPUST")
            ' A value of 1 marks the document as a copy: DodajRedakRacun then keeps the record of
            ' the old electronic ID and adds a new one instead of replacing it.
            .Add("CopyIndicator", GetType(Integer))


        End With

        ' One row per tax rate of a document, joined to TablicaDokumenti through IDDokument, with
        ' its own auto-increment RBR.
        _TablicaPorezi = New DataTable("Porezi")
        With _TablicaPorezi.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("POREZ_UKUPNO", GetType(Decimal))
            .Add("OPOREZIV_PROMET", GetType(Decimal))
            .Add("POREZ_STOPA", GetType(Decimal))
            .Add("CategoryID", GetType(String))
            .Add("CategoryName", GetType(String))
            .Add("SchemeName", GetType(String))
            .Add("SchemeTaxTypeCode", GetType(String))
            .Add("XMLReason", GetType(String))
            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
            .Add("AvansHandlan", GetType(Integer))

        End With
        ' Line items per document; unlike the other two tables, RBR here is a plain column without
        ' auto-increment, so whoever fills the table must set it.
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("GTIN", GetType(String))
            .Add("Cijena", GetType(Decimal))
            .Add("unitCode", GetType(String))
            .Add("InvoicedQuantity", GetType(Decimal))
            .Add("LineExtensionAmount", GetType(Decimal))
            .Add("TaxableAmount", GetType(Decimal))
            .Add("TaxAmount", GetType(Decimal))
            .Add("AllowanceChargeAmount", GetType(Decimal))
            .Add("MultiplierFactorNumeric", GetType(Decimal))
            .Add("POREZ_STOPA", GetType(Decimal))
            .Add("CategoryID", GetType(String))
            .Add("CategoryName", GetType(String))
            .Add("SchemeName", GetType(String))
            .Add("SchemeTaxTypeCode", GetType(String))
            .Add("XMLReason", GetType(String))
            .Add("KPD2025", GetType(String))
            .Add(New DataColumn("RBR", GetType(Integer)))
        End With
    End Function

    ''' <summary>
    ''' Builds empty tables only; sends made through an instance created this way are not mirrored
    ''' into an ERacuni object.
    ''' </summary>
    Public Sub New()
        InicijalizirajTablice()


    End Sub
    ''' <summary>
    ''' The given ERacuni instance receives a row in its TablicaDokumenti for every successful send.
    ''' </summary>
    Public Sub New(ByVal m_eRacuniBaza As ERacuni)
        InicijalizirajTablice()
        eRacunBaza = m_eRacuniBaza
    End Sub

    ''' <summary>
    ''' Records one sent document. Inside one transaction it optionally deletes the row of the
    ''' previous electronic ID, then inserts the new row. It updates the ERacuni mirror if present
    ''' and sets POSLANO on the matching local row. Returns True only when the insert yields a row
    ''' id; any exception rolls back, shows a message box and returns False.
    ''' </summary>
    Private Function DodajRedakRacun(ByVal VrstaDokument As Integer, ElectronicID As String, StatusDokument As Integer, DatumObrade As Date, provider As ProviderType, redakRacun As DataRow) As Boolean

        Using conn As New SQLiteConnection(kOpcijeLokalno.ConnectionString)
            Dim trans As SQLiteTransaction = Nothing
            Try
                conn.Open()
                Dim sql As String = ""
                ' One command object is reused: its text is replaced before each execution and its
                ' parameters are cleared after the delete so the insert starts with an empty
                ' parameter list.
                Dim command As New SQLiteCommand(sql, conn)
                trans = conn.BeginTransaction()
                ' Replacement case: a non-empty StariElectronicID on a non-copy means a resend, so
                ' the old record is removed and only the new electronic ID remains. Copies keep
                ' the old record.
                If redakRacun("StariElectronicID").ToString.Length > 0 AndAlso redakRacun("CopyIndicator").ToString <> "1" Then
                    sql = "DELETE FROM ERacuni  WHERE ElectronicID = @StariElectronicID"
                    command.CommandText = sql
                    command.Parameters.AddWithValue("@StariElectronicID", redakRacun("StariElectronicID").ToString)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                End If
                ' The INSERT and SELECT last_insert_rowid() run as one batch, so ExecuteScalar
                ' returns the new row's id, which becomes the ID of the mirrored row.
                sql = "INSERT INTO ERacuni (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci, Iznos, Valuta, eProvider, CopyIndicator) VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade,@Privitci, @Iznos, @Valuta, @eProvider, @CopyIndicator);SELECT last_insert_rowid()"
                command.CommandText = sql
                With command.Parameters
                    .AddWithValue("@IDDokument", redakRacun("IDDokument"))
                    .AddWithValue("@VrstaDokumenta", VrstaDokument)
                    .AddWithValue("@NazivSender", redakRacun("NAZIV_SENDER").ToString)
                    .AddWithValue("@OIBSender", redakRacun("OIB_SENDER").ToString)
                    .AddWithValue("@MailSender", redakRacun("MAIL_SENDER").ToString)
                    .AddWithValue("@NazivPrimatelj", redakRacun("NAZIV_PRIMATELJ").ToString)
                    .AddWithValue("@OIBPrimatelj", redakRacun("OIB_PRIMATELJ").ToString)
                    .AddWithValue("@MailPrimatelj", redakRacun("MAIL_PRIMATELJ").ToString)
                    .AddWithValue("@BrojDokumenta", redakRacun("BROJ_RACUNA").ToString)
                    ' Date and time strings are joined with a space and parsed by CDate under the
                    ' current culture; an unparseable pair throws, which rolls back the
                    ' transaction and returns False.
                    .AddWithValue("@DatumDokumenta", CDate(redakRacun("DATUM_RACUNA").ToString + " " + redakRacun("VRIJEME_RACUNA").ToString))
                    .AddWithValue("@FileName", IO.Path.GetFileName(redakRacun("FULL_FILE_NAME").ToString))
                    .AddWithValue("@ElectronicID", ElectronicID)
                    .AddWithValue("@StatusDokumenta", StatusDokument)
                    .AddWithValue("@DatumObrade", DatumObrade)
                    .AddWithValue("@Privitci", redakRacun("Privitci").ToString)
                    .AddWithValue("@eProvider", provider.ToString)
                    .AddWithValue("@Iznos", redakRacun("IZNOS_UKUPNO"))
                    .AddWithValue("@Valuta", redakRacun("VALUTA").ToString)
                    ' CopyIndicator is stored only when it is exactly "1"; any other value,
                    ' including 0 or empty, is written as NULL.
                    If redakRacun("CopyIndicator").ToString.Length > 0 AndAlso redakRacun("CopyIndicator").ToString = "1" Then
                        .AddWithValue("@CopyIndicator", redakRacun("CopyIndicator"))
                    Else
                        .AddWithValue("@CopyIndicator", DBNull.Value)
                    End If

                End With
                Dim uradjeno As Boolean = True
                Dim lastInsertRowID = command.ExecuteScalar
                Dim redoviDokument As DataRow()
                If lastInsertRowID IsNot Nothing AndAlso (Not lastInsertRowID.Equals(DBNull.Value)) Then
                    If eRacunBaza IsNot Nothing Then

                        Dim red_dokument As DataRow
                        ' Chooses the mirror row. A copy always gets a new row. A resend whose old
                        ' electronic ID is already in the mirror table reuses that row, setting
                        ' uradjeno to False. Every other case gets a new row.
                        If redakRacun("CopyIndicator").ToString = "1" Then
                            red_dokument = eRacunBaza.TablicaDokumenti.NewRow
                        ElseIf redakRacun("StariElectronicID").ToString.Length > 0 Then
                            redoviDokument = eRacunBaza.TablicaDokumenti.Select("ElectronicID = '" & redakRacun("StariElectronicID") & "'")
                            If redoviDokument.Length > 0 Then
                                red_dokument = redoviDokument(0)
                                uradjeno = False
                            Else
                                red_dokument = eRacunBaza.TablicaDokumenti.NewRow
                            End If
                        Else
                            red_dokument = eRacunBaza.TablicaDokumenti.NewRow
                        End If

                        ' These assignments need ID, KolonaNaziv, KolonaOIB, KolonaMail and the
                        ' other names to exist in the ERacuni table; a missing column throws and
                        ' the whole transaction is rolled back.
                        red_dokument("ID") = lastInsertRowID
                        red_dokument("IDDokument") = redakRacun("IDDokument")
                        red_dokument("VrstaDokumenta") = VrstaDokument
                        red_dokument("StatusDokumenta") = StatusDokument
                        red_dokument("DatumObrade") = DatumObrade
                        red_dokument("NAZIV_SENDER") = redakRacun("NAZIV_SENDER").ToString
                        red_dokument("OIB_SENDER") = redakRacun("OIB_SENDER").ToString
                        red_dokument("MAIL_SENDER") = redakRacun("MAIL_SENDER").ToString
                        red_dokument("NAZIV_PRIMATELJ") = redakRacun("NAZIV_PRIMATELJ").ToString
                        red_dokument("OIB_PRIMATELJ") = redakRacun("OIB_PRIMATELJ").ToString
                        red_dokument("MAIL_PRIMATELJ") = redakRacun("MAIL_PRIMATELJ").ToString
                        red_dokument("BROJ_RACUNA") = redakRacun("BROJ_RACUNA").ToString
                        red_dokument("DATUM_RACUNA") = redakRacun("DATUM_RACUNA").ToString
                        red_dokument("VRIJEME_RACUNA") = redakRacun("VRIJEME_RACUNA").ToString
                        red_dokument("FILE_NAME") = IO.Path.GetFileName(redakRacun("FULL_FILE_NAME").ToString)
                        red_dokument("ElectronicID") = ElectronicID
                        red_dokument("DatumDokumenta") = CDate(redakRacun("DATUM_RACUNA").ToString + " " + redakRacun("VRIJEME_RACUNA").ToString)
                        red_dokument("Iznos") = redakRacun("IZNOS_UKUPNO")
                        red_dokument("Valuta") = redakRacun("Valuta").ToString
                        red_dokument("CopyIndicator") = redakRacun("CopyIndicator")
                        ' The Kolona columns repeat the recipient fields just set on the same row.
                        red_dokument("KolonaNaziv") = red_dokument("NAZIV_PRIMATELJ")
                        red_dokument("KolonaOIB") = red_dokument("OIB_PRIMATELJ")
                        red_dokument("KolonaMail") = red_dokument("MAIL_PRIMATELJ")
                        If uradjeno = False Then


                            ' A reused row is already in the table, so AcceptChanges turns the new
                            ' values into its original values instead of leaving them pending. A
                            ' new row has to be added with Rows.Add instead.
                            red_dokument.AcceptChanges()
                        Else
                            eRacunBaza.TablicaDokumenti.Rows.Add(red_dokument)
                        End If
                    End If
                    ' POSLANO is set only when exactly one local row has this RBR; zero or several
                    ' matches leave the flag unchanged.
                    redoviDokument = _TablicaDokumenti.Select("RBR = " + redakRacun("RBR").ToString)
                    If redoviDokument.Length = 1 Then

                        redoviDokument(0)("POSLANO") = 1
                    End If
                    DodajRedakRacun = True
                Else
                    DodajRedakRacun = False
                End If
                ' Commit comes after the in-memory updates, so an exception there also undoes the
                ' DELETE and INSERT, while edits already made to the DataTables stay.
                trans.Commit()
            Catch ex As Exception
                If trans IsNot Nothing Then trans.Rollback()
                MsgBox(ex.Message)
                DodajRedakRacun = False
            Finally
                conn.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Writes the XML string to file_path, deleting any existing file first. Returns False and
    ''' shows the error in a message box when deleting, opening or writing fails.
    ''' </summary>
    Private Function NapraviXmlRacun(strxml As String, file_path As String) As Boolean

        Dim fs As System.IO.FileStream
        Dim uradjen_zapis As Boolean = True

        Try

            If System.IO.File.Exists(file_path) Then
                System.IO.File.Delete(file_path)
            End If
            fs = System.IO.File.Open(file_path, IO.FileMode.Create, IO.FileAccess.Write)

            ' Disposing the StreamWriter also closes the underlying FileStream, so fs needs no
            ' separate Close.
            Using strWriter As New System.IO.StreamWriter(fs)
                strWriter.Write(strxml)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            uradjen_zapis = False
        End Try
        NapraviXmlRacun = uradjen_zapis

    End Function
    ''' <summary>
    ''' Fills extra reference fields on the document rows from ERacuniDodatno for one document kind,
    ''' m_vrsta_racuna. It does nothing when the table is empty. Errors are shown in a message box
    ''' and leave the rows partly filled.
    ''' </summary>
    Public Sub PopuniDodatno(ByVal m_vrsta_racuna As Integer)
        If _TablicaDokumenti IsNot Nothing AndAlso _TablicaDokumenti.Rows.Count > 0 Then
            Dim redoviDokument As DataRow() = _TablicaDokumenti.Select()
            ' Builds the IN list for the query from the IDDokument values of all current document
            ' rows.
            Dim sqlWhere As String = DajDataRowsSqlIn(redoviDokument, "IDDokument")
            Using conn As New SQLiteConnection(kOpcijeLokalno.ConnectionString)
                Dim cmd As SQLiteCommand, dr As SQLiteDataReader
                Try
                    conn.Open()

                    cmd = New SQLiteCommand("SELECT IDDokument, RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, HRObracunPDVPoNaplati FROM ERacuniDodatno WHERE IDDokument IN " + sqlWhere + " AND VrstaDokument=" + m_vrsta_racuna.ToString, conn)
                    ' CloseConnection makes closing the reader close the connection as well; the
                    ' Finally block closes it again in case the reader was never created.
                    dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        ' A database row is applied only when exactly one document row has that
                        ' IDDokument and that Vrsta; zero or several matches skip it.
                        redoviDokument = _TablicaDokumenti.Select("IDDokument = " + dr("IDDokument").ToString + " AND Vrsta = " + m_vrsta_racuna.ToString)
                        If redoviDokument.Length = 1 Then
                            ' The loop starts at 1 to skip IDDokument in column 0. Every other
                            ' selected column whose name exists in the document table is copied,
                            ' DBNull included.
                            For i As Integer = 1 To dr.FieldCount - 1
                                If _TablicaDokumenti.Columns.Contains(dr.GetName(i)) Then
                                    redoviDokument(0)(dr.GetName(i)) = dr.Item(i)
                                End If

                            Next
                        End If
                    Loop
                    dr.Close()

                Catch ex As Exception
                    MsgBox("Došlo je do greške kod popunjavanja posdataka !" + vbCrLf + "Opis greške : " + ex.Message)
                Finally
                    conn.Close()
                End Try
            End Using


        End If

    End Sub

    ''' <summary>
    ''' Sends one invoice payload through the chosen provider and returns the provider's result. An
    ''' empty payload returns Nothing without contacting anyone. A result with a non-empty
    ''' ElectronicId is recorded locally through DodajRedakRacun. Any exception is caught and shown
    ''' in a message box, and SendResponse is returned as it stood.
    ''' </summary>
    Public Async Function SaljiXMLInvoiceAsync(redakRacun As DataRow, payload As String, provider As ProviderType, VrstaDokument As Integer) As Task(Of SendInvoiceResult)

        Dim poruka As String = "Došlo je do greške kod slanja dokumenta !"
        SendResponse = Nothing
        Try

            If payload.Length = 0 Then Return SendResponse
            ' A new client is created for every call, each branch with its own credentials. The
            ' first uses a certificate path and password. The second uses an API key plus
            ' SoftwareId. The third uses username, password and company settings.
            Select Case provider
                Case ProviderType.Fina
                    Dim finaClient = ERacunConnector.ERacunConnector.Create(
                        ProviderType.Fina,
                        New ProviderOptions() With {
                            .BaseUrl = FinaBaseUrl,
                            .CertificatePath = kOpcijeTvrtka.eUserCertifikatePath,
                            .CertificatePassword = kOpcijeTvrtka.eRacuniCertifikatePass
                        })
                    SendResponse = Await finaClient.SendInvoiceAsync(New InvoicePayload() With {.InvoiceNumber = redakRacun("BROJ_RACUNA").ToString, .PayloadXml = payload})
                Case ProviderType.ePoslovanje
                    Dim eposlClient = ERacunConnector.ERacunConnector.Create(
                        ProviderType.ePoslovanje,
                        New ProviderOptions() With {
                            .BaseUrl = EPoslovanjeBaseUrl,
                            .ApiKey = kOpcijeTvrtka.eRacuniApiKey,
                            .AdditionalSettings = New Dictionary(Of String, String) From {
                                {"SoftwareId", kOpcijeTvrtka.eSoftwareID}
                            }
                        })
                    SendResponse = Await eposlClient.SendInvoiceAsync(
                        New InvoicePayload() With {
                            .InvoiceNumber = redakRacun("BROJ_RACUNA").ToString,
                            .PayloadXml = payload
                        })
                Case ProviderType.MojERacun


                    ' Tada provider stvaramo i šaljemo dokument
                    Dim mojERacunClient = ERacunConnector.ERacunConnector.Create(
                        ProviderType.MojERacun,
                        New ProviderOptions() With {
                            .BaseUrl = MojERacunBaseUrl,
                            .ApiKey = "YOUR_MOJERACUN_API_KEY",
                            .Username = kOpcijeTvrtka.eRacuniUser,
                            .Password = kOpcijeTvrtka.eRacuniPass,
                            .AdditionalSettings = New Dictionary(Of String, String) From {
                        {"CompanyId", kOpcijeTvrtka.OIB},
                        {"CompanyBu", String.Empty},
                        {"SoftwareId", kOpcijeTvrtka.eSoftwareID}
                    }
                        })
                    Dim invoice As New InvoicePayload() With {
                        .InvoiceNumber = redakRacun("BROJ_RACUNA").ToString,
                        .PayloadXml = payload
                    }
                    SendResponse = Await mojERacunClient.SendInvoiceAsync(invoice)


                ' Any other provider value throws, which the outer Catch turns into the generic
                ' error message.
                Case Else
                    Throw New InvalidOperationException("Nepodržani provider.")
            End Select

            ' A local record is written only with a non-empty electronic ID.
            ' UnifiedStatusCode.Value throws when the status has no value, and that exception ends
            ' in the generic message. DodajRedakRacun reports its own failures, and its result is
            ' not checked here.
            If SendResponse IsNot Nothing AndAlso SendResponse.ElectronicId.Length > 0 Then
                'Hendlanje unosa poruke u lokalnu bazu
                DodajRedakRacun(VrstaDokument, SendResponse.ElectronicId, SendResponse.UnifiedStatusCode.Value, Date.Now, provider, redakRacun)

            End If
        Catch ex As Exception
            ' When the exception message starts with the provider prefix tested below, the text
            ' after "Response:" is parsed as JSON and shown in a readable form. Example: details
            ' "A; B Trace x; A" become the lines A and B, with error as the dialog title.
            Try
                Dim tekstGreske As String = ex.Message
                ' Ako poruka počinje s "ePoslovanje", pokušaj izvući čisti JSON i izraziti polja primjereno
                If tekstGreske.StartsWith("ePoslovanje", StringComparison.OrdinalIgnoreCase) Then
                    Dim responseToken As String = "Response:"
                    Dim idx As Integer = tekstGreske.IndexOf(responseToken, StringComparison.OrdinalIgnoreCase)
                    ' Requires at least one character after the token, so Substring cannot start
                    ' past the end of the message.
                    If idx > -1 AndAlso idx + responseToken.Length < tekstGreske.Length Then
                        Dim jsonPart As String = tekstGreske.Substring(idx + responseToken.Length).Trim()

                        ' Pokušaj parsirati JSON i izvući "error" i "details"
                        Dim mainMessage As String = String.Empty
                        Dim detailsMessage As String = String.Empty
                        Try
                            ' Only string-typed error and details values are used. Text that is
                            ' not JSON, or JSON of another shape, is ignored here, and the generic
                            ' message is shown below.
                            Dim jo = Newtonsoft.Json.Linq.JToken.Parse(jsonPart)

                            Dim errToken = jo("error")
                            Dim detToken = jo("details")

                            If errToken IsNot Nothing AndAlso errToken.Type = Newtonsoft.Json.Linq.JTokenType.String Then
                                mainMessage = errToken.ToString()
                            End If

                            If detToken IsNot Nothing AndAlso detToken.Type = Newtonsoft.Json.Linq.JTokenType.String Then
                                detailsMessage = detToken.ToString()
                            End If
                        Catch
                            ' Ignoriramo parse greške - koristit ćemo fallback ispis
                        End Try

                        ' Ako imamo details, očistimo ga od trace dijelova i duplikata da popup bude čitljiv
                        If Not String.IsNullOrWhiteSpace(detailsMessage) Then
                            ' 1) Nađi potencijalne dijelove poruka
                            Dim parts = detailsMessage.Split(New Char() {";"c, vbLf(0), vbCr(0)}, StringSplitOptions.RemoveEmptyEntries)

                            ' 2) Očisti pojedine dijelove (izbaci sve nakon 'Trace') i ukloni duplikate
                            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
                            ' Each part is cut before any "Trace" text. Empty results are dropped,
                            ' and the HashSet drops parts that repeat exactly.
                            For Each dio As String In parts
                                Dim s As String = If(dio, String.Empty).Trim()
                                If s.Length = 0 Then Continue For
                                Dim tIdx As Integer = s.IndexOf("Trace", StringComparison.OrdinalIgnoreCase)
                                If tIdx >= 0 Then s = s.Substring(0, tIdx).Trim()
                                If s.Length > 0 Then seen.Add(s)
                            Next

                            ' 3) Ako postoje unikatni dijelovi, sastavi detailsMessage s prijelomom retka između svakog dijela
                            If seen.Count > 0 Then
                                detailsMessage = String.Join(vbCrLf, seen)
                            End If
                        End If

                        ' If either value was found, the dialog shows the details, or the whole
                        ' message when there are none. Its title is the error, or a fixed title
                        ' when there is none. It then returns without the generic message.
                        If Not String.IsNullOrWhiteSpace(mainMessage) OrElse Not String.IsNullOrWhiteSpace(detailsMessage) Then
                            Dim msgText As String = detailsMessage
                            If String.IsNullOrWhiteSpace(msgText) Then msgText = tekstGreske
                            Dim title As String = mainMessage
                            If String.IsNullOrWhiteSpace(title) Then title = "ePoslovanje greška"
                            MsgBox(msgText, MsgBoxStyle.Critical, title)
                            Return SendResponse
                        End If
                    End If
                End If

                ' Reached for messages without the prefix, without a usable JSON part, or without
                ' error and details values.
                MsgBox(poruka & vbCrLf & "Opis greške :" & ex.Message)
            Catch
                ' Any failure while formatting the message still shows the generic text, so
                ' nothing escapes this method.
                MsgBox(poruka & vbCrLf & "Opis greške :" & ex.Message)
            End Try
        End Try

        Return SendResponse


    End Function

    ''' <summary>
    ''' Requests an API key with the given username and password. The first provider case returns an
    ''' empty string without contacting anything. Every failure, including an unsupported provider,
    ''' is shown in a message box and also returns an empty string, so callers cannot tell a failure
    ''' apart from an empty key.
    ''' </summary>
    Public Async Function GetApiKeyAsync(provider As ProviderType, username As String, password As String) As Task(Of String)
        Try
            Select Case provider
                Case ProviderType.Fina
                    ' Fina tipicno ne vraca API kljuc, pa ostavljamo prazno
                    Return String.Empty

                Case ProviderType.ePoslovanje
                    Dim eposlClient = ERacunConnector.ERacunConnector.Create(
                        ProviderType.ePoslovanje,
                        New ProviderOptions() With {
                            .BaseUrl = EPoslovanjeBaseUrl,
                            .ApiKey = "...",
                            .Username = username,
                            .Password = password,
                            .AdditionalSettings = New Dictionary(Of String, String) From {
                                {"VatId", kOpcijeTvrtka.OIB},
                                {"SoftwareId", kOpcijeTvrtka.eSoftwareID}
                            }
                        })
                    ' ConfigureAwait(False) lets the rest of the method resume without the
                    ' captured context.
                    Return Await eposlClient.GetApiKeyAsync().ConfigureAwait(False)

                Case ProviderType.MojERacun
                    Dim mojERacunClient = ERacunConnector.ERacunConnector.Create(
                        ProviderType.MojERacun,
                        New ProviderOptions() With {
                            .BaseUrl = MojERacunBaseUrl,
                            .ApiKey = String.Empty,
                            .Username = username,
                            .Password = password,
                            .AdditionalSettings = New Dictionary(Of String, String) From {
                                {"CompanyId", kOpcijeTvrtka.OIB},
                                {"CompanyBu", String.Empty},
                                {"SoftwareId", kOpcijeTvrtka.eSoftwareID}
                            }
                        })
                    Return Await mojERacunClient.GetApiKeyAsync().ConfigureAwait(False)

                Case Else
                    ' Caught by the Catch below, so callers get an empty string rather than this
                    ' exception.
                    Throw New InvalidOperationException("Nepodržani provider za dohvat API ključa.")
            End Select

        Catch ex As Exception
            MsgBox("Došlo je do greške kod dohvaćanja API ključa!" & vbCrLf &
                   "Provider: " & provider.ToString() & vbCrLf &
                   "Opis greške: " & ex.Message)
            Return String.Empty
        End Try
    End Function

End Class
