' Shared helpers for building e-invoice documents: they validate partners, tax identifiers and
' units, fill invoice rows with tax and unit codes, and escape text for XML. The lookup functions
' read tables from the module-level kGlavna, which is set from their mGlavna argument only while
' it is still Nothing, so arguments passed on later calls are ignored. Tax rows are filled in two
' passes: a category code comes from TablaPorezi, then InicijalizirajTablicuTaxType lazily builds
' a fixed in-memory table that supplies the name and scheme columns for that code. The remaining
' functions format SQL IN lists, split addresses and map file extensions to MIME types.
Imports System.IO

Public Module Module1

    ''' <summary>
    ''' Module-wide instances shared by every caller; kOpcijeTvrtka and kGlavna are filled lazily by
    ''' the E* functions below from their arguments the first time they are Nothing.
    ''' </summary>
    Public kOpcijeLokalno As Tipovi.OpcijeLokalno
    Public kOpcijeOperater As Tipovi.OpcijeOperater
    Public kOpcijeTvrtka As Tipovi.OpcijeTvrtka

    Public kPrintanje As Baza.Printanje
    Public kGlavna As Baza.Glavna

    Private _TablicaTaxType As DataTable
    ''' <summary>
    ''' Backing table for the tax category lookup; setting it to Nothing makes the next
    ''' InicijalizirajTablicuTaxType call rebuild the default rows.
    ''' </summary>
    Public Property TablicaTaxType() As DataTable
        Get
            Return _TablicaTaxType
        End Get
        Set(value As DataTable)
            _TablicaTaxType = value
        End Set
    End Property

    ''' <summary>
    ''' Status codes grouped into rejected and completed sets; a status found in neither array
    ''' belongs to neither group.
    ''' </summary>
    Public ePaymentRejectedStatuses As String() = {"BLCK", "CANC", "RJCT"}
    Public ePaymentDoneStatuses As String() = {"ACCC", "ACSC"}

    ''' <summary>
    ''' Base addresses for the external services, kept as mutable module fields so they can be
    ''' overridden at run time.
    ''' </summary>
    Public MojERacunBaseUrl As String = "https://www.moj-eracun.hr/"
    Public EPoslovanjeBaseUrl As String = "https://eracun.eposlovanje.hr/"
    Public FinaBaseUrl As String = "https://cis.porezna-uprava.hr:8509/FiskalizacijaService"

    ''' <summary>
    ''' Builds the table only on the first call (or after the property is set to Nothing), so
    ''' repeated calls return the same instance with its rows unchanged.
    ''' </summary>
    Public Function InicijalizirajTablicuTaxType() As DataTable
        If _TablicaTaxType Is Nothing Then
            _TablicaTaxType = New DataTable("TablicaTaxType")
            With _TablicaTaxType.Columns
                .Add("CategoryID", GetType(String))
                .Add("CategoryName", GetType(String))
                .Add("SchemeName", GetType(String))
                .Add("SchemeTaxTypeCode", GetType(String))
                .Add("DisplayName", GetType(String))
            End With
            'Standard-rated VAT
            _TablicaTaxType.Rows.Add("S", "HR:PDV25", "VAT", "Standard rated", "PDV 25%")
            _TablicaTaxType.Rows.Add("S", "HR:PDV13", "VAT", "Standard rated", "PDV 13%")
            _TablicaTaxType.Rows.Add("S", "HR:PDV5", "VAT", "Standard rated", "PDV 5%")
            'Zero-rated VAT
            _TablicaTaxType.Rows.Add("Z", "HR:Z", "VAT", "Zero rated", "Nulta stopa PDV-a")
            _TablicaTaxType.Rows.Add("AE", "HR:AE", "VAT", "Zero rated", "Prijenos porezne obveze")
            'Zero-rated from VAT
            _TablicaTaxType.Rows.Add("E", "HR:E", "VAT", "ZeroRated", "Drugi razlozi oslobađanja PDV")
            'Not Subject to VAT
            _TablicaTaxType.Rows.Add("O", "HR:O", "VAT", "Zero rated", "Ne podliježe PDV-u")
        End If
        Return _TablicaTaxType
    End Function

    Public Function FormatXml(nesto As String) As String
        ' Nothing yields an empty string rather than an exception, so optional fields can be
        ' passed straight in.
        If nesto Is Nothing Then
            Return String.Empty
        Else
            ' "&" is replaced first so the entities added afterwards are not escaped again: "<"
            ' becomes "&lt;", not "&amp;lt;". Apostrophes stay as they are.
            Return nesto.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
        End If
    End Function

    ''' <summary>
    ''' Builds a SQL IN list text; {3, 7, 9} gives "(3,7,9)" and an empty array gives "()".
    ''' </summary>
    Public Function DajIndexiSqlIn(indexi() As Integer) As String
        Dim vrati As String = "("
        ' The flag puts a comma before every value except the first, so the list never starts with
        ' a separator.
        Dim prvi_prosao As Boolean = False
        For i As Integer = 0 To indexi.Length - 1
            If prvi_prosao Then
                vrati = vrati & "," & indexi(i).ToString
            Else
                vrati = vrati & indexi(i).ToString
                prvi_prosao = True
            End If
        Next
        vrati = vrati & ")"

        Return vrati
    End Function

    ''' <summary>
    ''' Same as DajIndexiSqlIn but takes each row's value from the named column, inserted exactly as
    ''' ToString renders it, with no quoting.
    ''' </summary>
    Public Function DajDataRowsSqlIn(redovi() As DataRow, naziv_id_kolona As String) As String
        Dim vrati As String = "("
        Dim prvi_prosao As Boolean = False
        For i As Integer = 0 To redovi.Length - 1
            If prvi_prosao Then
                vrati = vrati & "," & redovi(i)(naziv_id_kolona).ToString
            Else
                vrati = vrati & redovi(i)(naziv_id_kolona).ToString
                prvi_prosao = True
            End If
        Next
        vrati = vrati & ")"

        Return vrati
    End Function

    ''' <summary>
    ''' Splits a one-line address at its last space: "Some Street 12a" gives "Some Street" when
    ''' VracamAdresu is True and "12a" when it is False.
    ''' </summary>
    Public Function DajAdresaSubstring(innString As String, VracamAdresu As Boolean) As String
        If innString Is Nothing Then
            Return String.Empty
        End If

        innString = innString.Trim
        ' Input made only of whitespace returns empty for both parts.
        If innString.Length = 0 Then Return String.Empty

        Dim lastSpaceIndex As Integer = innString.LastIndexOf(" "c)

        ' With no space, the whole text counts as the street and the house part is empty, e.g.
        ' "Street" gives "Street" or "".
        If lastSpaceIndex < 0 Then
            If VracamAdresu Then
                Return innString
            Else
                Return String.Empty
            End If
        End If


        ' TrimEnd removes extra spaces before the split point, so "Street  12" still gives
        ' "Street".
        Dim addressPart As String = innString.Substring(0, lastSpaceIndex).TrimEnd()
        Dim housePart As String = innString.Substring(lastSpaceIndex + 1).Trim()

        If VracamAdresu Then
            Return addressPart
        Else
            Return housePart
        End If
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and returns it as Base64.
    ''' </summary>
    Public Function DajFileBase64(file_name As String) As String
        Dim vrati_vrijednost As String = String.Empty
        Try
            Dim vrati As Byte() = File.ReadAllBytes(file_name)
            vrati_vrijednost = Convert.ToBase64String(vrati)
        Catch ex As Exception
        End Try
        Return vrati_vrijednost
    End Function

    ''' <summary>
    ''' Maps a document type number to its printed label; any value other than 1, 2 or 3 gives an
    ''' empty string.
    ''' </summary>
    Public Function VrstaDokumentString(m_vrsta As Integer) As String
        Dim vrati As String = String.Empty
        Select Case m_vrsta
            Case 1 : vrati = "VEL.RAČUN"
            Case 2 : vrati = "MAL.RAČUN"
            Case 3 : vrati = "AVANS"
        End Select
        Return vrati
    End Function

    Public Function DajMimeType(ekstenzija As String) As String
        Dim vrati As String = String.Empty
        ' Matching is exact and case-sensitive with the leading dot, so ".PDF" falls to the
        ' default; ".tar.gz" matches only when the caller passes that whole string.
        Select Case ekstenzija
            Case ".au"     : vrati =     "audio/basic"
            Case ".avi"    : vrati =     "video/avi"
            Case ".bmp"    : vrati =     "image/bmp"
            Case ".bz2"    : vrati =     "application/x-bzip2"
            Case ".css"    : vrati =     "text/css"
            Case ".dtd"    : vrati =     "application/xml-dtd"
            Case ".doc"    : vrati =     "application/msword"
            Case ".docx"   : vrati =     "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".dotx"   : vrati =     "application/vnd.openxmlformats-officedocument.wordprocessingml.template"
            Case ".es"     : vrati =     "application/ecmascript"
            Case ".exe"    : vrati =     "application/octet-stream"
            Case ".gif"    : vrati =     "image/gif"
            Case ".gz"     : vrati =     "application/x-gzip"
            Case ".hqx"    : vrati =     "application/mac-binhex40"
            Case ".html"   : vrati =     "text/html"
            Case ".jar"    : vrati =     "application/java-archive"
            Case ".jpg"    : vrati =     "image/jpeg"
            Case ".jpeg"   : vrati =     "image/jpeg"
            Case ".js"     : vrati =     "application/x-javascript"
            Case ".midi"   : vrati =     "audio/x-midi"
            Case ".mp3"    : vrati =     "audio/mpeg"
            Case ".mpeg"   : vrati =     "video/mpeg"
            Case ".ogg"    : vrati =     "application/ogg"
            Case ".pdf"    : vrati =     "application/pdf"
            Case ".pl"     : vrati =     "application/x-perl"
            Case ".png"    : vrati =     "image/png"
            Case ".x-png"  : vrati =     "image/png"
            Case ".potx"   : vrati =     "application/vnd.openxmlformats-officedocument.presentationml.template"
            Case ".ppsx"   : vrati =     "application/vnd.openxmlformats-officedocument.presentationml.slideshow"
            Case ".ppt"    : vrati =     "application/vnd.ms-powerpoint"
            Case ".pptx"   : vrati =     "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".ps"     : vrati =     "application/postscript"
            Case ".qt"     : vrati =     "video/quicktime"
            Case ".ra"     : vrati =     "audio/x-pn-realaudio"
            Case ".ram"    : vrati =     "audio/x-pn-realaudio"
            Case ".rdf"    : vrati =     "application/rdf"
            Case ".rtf"    : vrati =     "application/rtf"
            Case ".sgml"   : vrati =     "text/sgml"
            Case ".sit"    : vrati =     "application/x-stuffit"
            Case ".sldx"   : vrati =     "application/vnd.openxmlformats-officedocument.presentationml.slide"
            Case ".svg"    : vrati =     "image/svg+xml"
            Case ".swf"    : vrati =     "application/x-shockwave-flash"
            Case ".tar.gz" : vrati =     "application/x-tar"
            Case ".tgz"    : vrati =     "application/x-tar"
            Case ".tiff"   : vrati =     "image/tiff"
            Case ".tsv"    : vrati =     "text/tab-separated-values"
            Case ".txt"    : vrati =     "text/plain"
            Case ".wav"    : vrati =     "audio/wav"
            Case ".xlam"   : vrati =     "application/vnd.ms-excel.addin.macroEnabled.12"
            Case ".xls"    : vrati =     "application/vnd.ms-excel"
            Case ".xlsb"   : vrati =     "application/vnd.ms-excel"
            Case ".xlsx"   : vrati =     "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".xltx"   : vrati =     "application/vnd.openxmlformats-officedocument.spreadsheetml.template"
            Case ".xml"    : vrati =     "application/xml"
            Case ".zip"    : vrati =     "application/zip"
            Case Else      : vrati =     "application/octet-stream"
        End Select
        Return vrati
    End Function

    ''' <summary>
    ''' Joins address, postal code and place as "Street 1, 12345 Town" and escapes the result for
    ''' XML; Nothing parts concatenate as empty text.
    ''' </summary>
    Public Function TDUAdresaOneLine(strAdresa As String, strPosta As String, strSjediste As String) As String
        Return FormatXml(strAdresa & ", " & strPosta & " " & strSjediste)
    End Function

    ''' <summary>
    ''' Validates an 11-digit tax number by recomputing its check digit from the first ten digits
    ''' and comparing it with the last one.
    ''' </summary>
    Public Function CheckOIB(ByVal OIB As String) As Boolean

        If String.IsNullOrWhiteSpace(OIB) Then
            Return False
        End If

        OIB = OIB.Trim()

        ' Two leading letters are treated as a prefix and removed, so a value made of two letters
        ' followed by 11 digits is checked on those 11 digits.
        Dim fizickaOsoba As Boolean = OIB.Length >= 2 AndAlso Char.IsLetter(OIB(0)) AndAlso Char.IsLetter(OIB(1))

        If fizickaOsoba Then
            OIB = OIB.Substring(2)
        End If

        If OIB.Length <> 11 Then
            Return False
        End If

        Dim broj As Long
        ' Rejects values that do not parse as a whole number before individual characters are
        ' converted.
        If Not Long.TryParse(OIB, broj) Then
            Return False
        End If

        ' The running value starts at 10 and stays in the range 1 to 10 after each Mod 10 step,
        ' because zero is replaced by 10.
        Dim sum As Integer = 10
        Dim calculateNum As Integer

        ' For each of the first ten digits: add the digit, reduce Mod 10 (0 becomes 10), double,
        ' reduce Mod 11. For example, starting from 10 with digit 3: 13 Mod 10 = 3, times 2 = 6, 6
        ' Mod 11 = 6; with next digit 0: 6 times 2 = 12, Mod 11 = 1.
        For index As Short = 0 To 9 Step 1
            sum = sum + CInt(OIB.Substring(index, 1))
            sum = sum Mod 10
            If sum = 0 Then
                sum = 10
            End If
            sum = sum * 2
            sum = sum Mod 11
        Next

        ' The check digit is 11 minus the final value; a final value of 1 gives 10, which is
        ' written as 0.
        calculateNum = 11 - sum
        If calculateNum = 10 Then
            calculateNum = 0
        End If

        Return calculateNum = CInt(OIB.Substring(10, 1))
    End Function

    ''' <summary>
    ''' A partner passes only if OIB, Adresa, Mjesto, Posta and Drzava are all non-empty, the OIB
    ''' check digit is valid, and the address ends in a house part that contains a digit.
    ''' </summary>
    Public Function ProvijeraERacuniPartner(redak As DataRow) As Boolean
        Dim vrati As Boolean
        If redak IsNot Nothing Then
            If redak("OIB").ToString.Length = 0 OrElse
                redak("Adresa").ToString.Length = 0 OrElse
                redak("Mjesto").ToString.Length = 0 OrElse
                redak("Posta").ToString.Length = 0 OrElse
                redak("Drzava").ToString.Length = 0 Then
                vrati = False
            ElseIf CheckOIB(redak("OIB").ToString) = True Then
                vrati = True
            Else
                vrati = False
            End If
        End If

        ' Also skipped when redak is Nothing, because vrati then keeps its default False.
        If vrati = True Then
            ' Takes the text after the last space; "Some Street 12a" yields "12a", while "Some
            ' Street" yields "Street", which has no digit and fails.
            Dim Ulica As String = DajAdresaSubstring(redak("Adresa").ToString, False)
            If Ulica.Length = 0 Then
                vrati = False
            Else
                Dim TokenText As String = Ulica.Trim
                Dim HasNumberInLastArg As Boolean = False
                For Each ch As Char In TokenText
                    If Char.IsDigit(ch) Then
                        HasNumberInLastArg = True
                        Exit For
                    End If
                Next
                If HasNumberInLastArg = False Then
                    vrati = False
                End If
            End If
        End If

        Return vrati
    End Function

    ''' <summary>
    ''' Returns False once the row already has an ElectronicID; a Nothing row returns True.
    ''' </summary>
    Public Function ProvijeraERacuniMozeStatus(redak As DataRow) As Boolean
        Dim vrati As Boolean = True
        If redak IsNot Nothing Then
            If redak("ElectronicID").ToString.Length > 0 Then
                vrati = False
            Else
                vrati = True
            End If
        End If
        Return vrati
    End Function

    ''' <summary>
    ''' True only when exactly one unit row has this Naziv and that row has a non-empty XMLOznaka;
    ''' zero or several matches return False.
    ''' </summary>
    Public Function EDokumentProvjeriMjeru(NazivMjera As String, mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then
            kGlavna = mGlavna
        End If

        Dim ListaRedaka() As DataRow
        ' Single quotes are doubled so that a name containing an apostrophe stays a valid
        ' DataTable filter literal.
        ListaRedaka = kGlavna.TablaMjere.Select("Naziv = '" & NazivMjera.Replace("'", "''") & "'")

        Dim vrati_vrijednost As Boolean
        If ListaRedaka.Length = 1 Then
            If ListaRedaka(0)("XMLOznaka").ToString.Length > 0 Then
                vrati_vrijednost = True
            End If
        End If

        Return vrati_vrijednost
    End Function

    ''' <summary>
    ''' Writes the unit's XMLOznaka into unitCode when exactly one unit with this name has one; in
    ''' every other case it writes the default "H87".
    ''' </summary>
    Public Function EDokumentPopuniMjeru(RedakArtikal As DataRow, NazivMjera As String, mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then
            kGlavna = mGlavna
        End If

        Dim vrati As Boolean = True
        Dim ListaRedaka() As DataRow
        ListaRedaka = kGlavna.TablaMjere.Select("Naziv = '" & NazivMjera.Replace("'", "''") & "'")
        If ListaRedaka.Length = 1 Then
            If ListaRedaka(0)("XMLOznaka").ToString.Length > 0 Then
                RedakArtikal("unitCode") = ListaRedaka(0)("XMLOznaka")
                vrati = True
            Else
                RedakArtikal("unitCode") = "H87"
            End If
        Else
            RedakArtikal("unitCode") = "H87"
        End If

        Return vrati
    End Function

    ''' <summary>
    ''' Fills CategoryID, POREZ_STOPA and, for categories "O" and "E", XMLReason from the tax row
    ''' with this ID, then copies the name and scheme columns from the tax type table.
    ''' </summary>
    Public Function EAvansDokumentPopuniPorez(Redak As DataRow, IDPorez As Integer, popuniti As Boolean, mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then
            kGlavna = mGlavna
        End If

        Dim vrati As Boolean = True
        Dim ListaRedaka() As DataRow
        ListaRedaka = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If ListaRedaka.Length = 1 Then
            If ListaRedaka(0)("XMLOznaka").ToString.Length > 0 Then
                Redak("CategoryID") = ListaRedaka(0)("XMLOznaka")
                Redak("POREZ_STOPA") = ListaRedaka(0)("StopaUkupno")
                ' Only "O" and "E" need a reason here; the comparison is case-sensitive, and "AE"
                ' is not required to have one, unlike in EDokumentPopuniPorez.
                If Redak("CategoryID").ToString = "O" Or Redak("CategoryID").ToString = "E" Then
                    If ListaRedaka(0)("XMLReason").ToString.Length > 0 Then
                        Redak("XMLReason") = ListaRedaka(0)("XMLReason")
                        vrati = True
                    Else
                        vrati = False
                    End If
                Else
                    vrati = True
                End If
            Else
                vrati = False
            End If
        Else
            vrati = False
        End If

        ' The category columns are looked up only after the tax row has been accepted, so a
        ' rejected row keeps its earlier values for these three columns.
        If vrati Then
            'KreirajTabelu ako ne postoji
            InicijalizirajTablicuTaxType()

            ' The first matching row is taken; for "S" that is the first "S" row added, whatever
            ' the actual rate.
            ListaRedaka = TablicaTaxType.Select("CategoryID = '" & Redak("CategoryID").ToString & "'")
            If ListaRedaka.Length > 0 Then
                Redak("CategoryName") = ListaRedaka(0)("CategoryName")
                Redak("SchemeName") = ListaRedaka(0)("SchemeName")
                Redak("SchemeTaxTypeCode") = ListaRedaka(0)("SchemeTaxTypeCode")
            Else
                vrati = False
            End If
        End If

        Return vrati
    End Function
    ''' <summary>
    ''' Checks the tax row without filling anything and returns its XMLOznaka through oznakaPorez,
    ''' which is reset to empty first so a failed lookup never leaves an earlier value.
    ''' </summary>
    Public Function EDokumentProvjeriPorez(IDPorez As Integer, mGlavna As Baza.Glavna, ByRef oznakaPorez As String) As Boolean
        If kGlavna Is Nothing Then
            kGlavna = mGlavna
        End If
        oznakaPorez = String.Empty
        Dim vrati As Boolean = True
        Dim ListaRedaka() As DataRow
        ListaRedaka = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If ListaRedaka.Length = 1 Then
            If ListaRedaka(0)("XMLOznaka").ToString.Length > 0 Then
                oznakaPorez = ListaRedaka(0)("XMLOznaka").ToString
                ' Mirrors the reason rule of EAvansDokumentPopuniPorez: "O" and "E" need a
                ' non-empty XMLReason, compared case-sensitively.
                If ListaRedaka(0)("XMLOznaka").ToString = "O" Or ListaRedaka(0)("XMLOznaka").ToString = "E" Then
                    If ListaRedaka(0)("XMLReason").ToString.Length > 0 Then
                        vrati = True
                    Else
                        vrati = False
                    End If
                Else
                    vrati = True
                End If
            Else
                vrati = False
            End If
        Else
            vrati = False
        End If
        Return vrati
    End Function
    ''' <summary>
    ''' Same two-pass fill as EAvansDokumentPopuniPorez, but the reason rule is wider and ignores
    ''' case.
    ''' </summary>
    Public Function EDokumentPopuniPorez(Redak As DataRow, IDPorez As Integer, mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then
            kGlavna = mGlavna
        End If

        Dim vrati As Boolean = True
        Dim ListaRedaka() As DataRow
        ListaRedaka = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If ListaRedaka.Length = 1 Then
            If ListaRedaka(0)("XMLOznaka").ToString.Length > 0 Then
                Redak("CategoryID") = ListaRedaka(0)("XMLOznaka")
                Redak("POREZ_STOPA") = ListaRedaka(0)("StopaUkupno")

                Dim classification = Redak("CategoryID").ToString()
                ' "E", "AE" and "O" each need a non-empty XMLReason; for example, an "ae" category
                ' without a reason returns False, but POREZ_STOPA and CategoryID have already been
                ' written.
                If classification.Equals("E", StringComparison.OrdinalIgnoreCase) OrElse
                       classification.Equals("AE", StringComparison.OrdinalIgnoreCase) OrElse
                       classification.Equals("O", StringComparison.OrdinalIgnoreCase) Then
                    If ListaRedaka(0)("XMLReason").ToString.Length > 0 Then
                        Redak("XMLReason") = ListaRedaka(0)("XMLReason")
                        vrati = True
                    Else
                        vrati = False
                    End If
                Else
                    vrati = True
                End If
            Else
                vrati = False
            End If
        Else
            vrati = False
        End If

        If vrati Then
            'KreirajTabelu ako ne postoji
            InicijalizirajTablicuTaxType()

            ' The tax type filter uses the case-sensitive category text as stored, so a lower-case
            ' code that passed the check above finds no row and returns False.
            ListaRedaka = TablicaTaxType.Select("CategoryID = '" & Redak("CategoryID").ToString & "'")
            If ListaRedaka.Length > 0 Then
                Redak("CategoryName") = ListaRedaka(0)("CategoryName")
                Redak("SchemeName") = ListaRedaka(0)("SchemeName")
                Redak("SchemeTaxTypeCode") = ListaRedaka(0)("SchemeTaxTypeCode")
            Else
                vrati = False
            End If
        End If

        Return vrati
    End Function

    ''' <summary>
    ''' Copies a GTIN into the XML row from the column named by eRacuniEANArtikliKolona when artikal
    ''' is "0" or "1", otherwise clears it.
    ''' </summary>
    Public Function EDokumentPopuniGTIN(RedakArtikalZaXML As DataRow, RedakArtikalZaPrintanje As DataRow, mOpcijeTvrtka As Tipovi.OpcijeTvrtka) As Byte
        If kOpcijeTvrtka Is Nothing Then
            kOpcijeTvrtka = mOpcijeTvrtka
        End If

        Try
            Select Case RedakArtikalZaPrintanje("artikal").ToString
                Case "0"
                    RedakArtikalZaXML("GTIN") = RedakArtikalZaPrintanje(kOpcijeTvrtka.eRacuniEANArtikliKolona).ToString
                Case "1"
                    RedakArtikalZaXML("GTIN") = RedakArtikalZaPrintanje(kOpcijeTvrtka.eRacuniEANArtikliKolona).ToString
                Case Else
                    RedakArtikalZaXML("GTIN") = String.Empty
            End Select
        Catch ex As Exception
            RedakArtikalZaXML("GTIN") = String.Empty
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Replaces every character that is not allowed in a file name with "_", so "a:b?.txt" becomes
    ''' "a_b_.txt".
    ''' </summary>
    Public Function SanitizeFileName(fileName As String) As String
        ' Windows' invalid characters are added to this system's, so the name is the same everywhere.
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars().Union("""<>|:*?\").ToArray()

        Dim sanitizedFileName As String = fileName

        ' Each invalid character is replaced on its own pass over the whole string; the Union
        ' removes duplicates, so no character is handled twice.
        For Each invalidChar As Char In invalidChars
            sanitizedFileName = sanitizedFileName.Replace(invalidChar.ToString(), "_")
        Next

        Return sanitizedFileName
    End Function
End Module
