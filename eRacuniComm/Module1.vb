''' <summary>
''' Supplies shared helpers for building electronic invoice data: a lazily built in-memory table of
''' VAT categories, lookups that turn a tax rate's configured binding into a category and copy its
''' metadata onto invoice rows, and checks on partners, units and tax settings before a document is
''' produced. The tax and unit helpers read tables from kGlavna, which they fill from their argument
''' only while it is still Nothing, so the first caller's object is used by every later call. Tax
''' resolution always goes through TryGetTaxTypeDescriptor, which builds the table on first use and
''' matches a value against category name, then category ID, then display name. Smaller helpers
''' split street addresses, validate an OIB check digit, map file extensions to MIME types and
''' encode files as Base64.
''' </summary>
Public Module Module1

    Public kOpcijeLokalno As Tipovi.OpcijeLokalno
    Public kOpcijeOperater As Tipovi.OpcijeOperater
    Public kOpcijeTvrtka As Tipovi.OpcijeTvrtka
    Public kPrintanje As Baza.Printanje
    ''' <summary>
    ''' Filled lazily by the E-document methods below from their mGlavna argument when still
    ''' Nothing; once set, later arguments are ignored.
    ''' </summary>
    Public kGlavna As Baza.Glavna

    ''' <summary>
    ''' Backing store for the VAT category table; stays Nothing until InicijalizirajTablicuTaxType
    ''' runs or a caller assigns the property.
    ''' </summary>
    Private _TablicaTaxType As DataTable
    ''' <summary>
    ''' Exemption reason written for AE (reverse charge) rows whose tax rate has no XMLReason
    ''' configured.
    ''' </summary>
    Private Const PpoTaxExemptionReason As String = "Prijenos porezne obveze ('Reverse charge')"

    Public Property TablicaTaxType() As DataTable
        Get
            Return _TablicaTaxType
        End Get
        Set(ByVal value As DataTable)
            _TablicaTaxType = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the table only once; if a caller assigned a table through the property first, that
    ''' table is kept and searched as is, so it must carry the same five columns.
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
            ' The three "S" rows share CategoryID, so a lookup by ID "S" resolves to the first of
            ' them (HR:PDV25); CategoryName is the column that tells each row apart.
            _TablicaTaxType.Rows.Add({"S", "HR:PDV25", "VAT", "Standard rated", "PDV 25%"})
            _TablicaTaxType.Rows.Add({"S", "HR:PDV13", "VAT", "Standard rated", "PDV 13%"})
            _TablicaTaxType.Rows.Add({"S", "HR:PDV5", "VAT", "Standard rated", "PDV 5%"})
            _TablicaTaxType.Rows.Add({"Z", "HR:Z", "VAT", "Zero rated", "Nulta stopa PDV-a"})
            _TablicaTaxType.Rows.Add({"AE", "HR:AE", "VAT", "Zero rated", "Prijenos porezne obveze"})
            _TablicaTaxType.Rows.Add({"E", "HR:E", "VAT", "Zero rated", "Drugi razlozi oslobađanja PDV"})
            _TablicaTaxType.Rows.Add({"O", "HR:O", "VAT", "Zero rated", "Ne podliježe PDV-u"})
        End If
        Return _TablicaTaxType
    End Function

    ''' <summary>
    ''' Splits at the last space: "Ulica kralja Tomislava 5" gives "Ulica kralja Tomislava" when
    ''' VracamAdresu is True and "5" when False. Text with no space is treated as a street with no
    ''' house number.
    ''' </summary>
    Public Function DajAdresaSubstring(ByVal innString As String, VracamAdresu As Boolean) As String
        If innString Is Nothing Then Return String.Empty
        innString = innString.Trim()
        If innString.Length = 0 Then Return String.Empty

        Dim lastSpaceIndex As Integer = innString.LastIndexOf(" "c)
        If lastSpaceIndex < 0 Then
            If VracamAdresu Then
                Return innString
            Else
                Return String.Empty
            End If
        End If

        Dim adresaPart As String = innString.Substring(0, lastSpaceIndex).TrimEnd()
        Dim kucniBrojPart As String = innString.Substring(lastSpaceIndex + 1).Trim()

        If VracamAdresu Then
            Return adresaPart
        Else
            Return kucniBrojPart
        End If
    End Function

    ''' <summary>
    ''' Any failure while reading, such as a missing file, is swallowed and yields an empty string,
    ''' so callers must treat empty as failure.
    ''' </summary>
    Public Function DajFileBase64(ByVal file_name As String) As String
        Dim innString As String = String.Empty
        Try
            innString = Convert.ToBase64String(IO.File.ReadAllBytes(file_name))
        Catch ex As Exception
        End Try
        Return innString
    End Function

    ''' <summary>
    ''' Values other than 1, 2 and 3 yield an empty string.
    ''' </summary>
    Public Function VrstaDokumentString(ByVal m_vrsta As Integer) As String
        Dim innString As String
        innString = String.Empty
        Select Case m_vrsta
            Case 1
                innString = "VEL.RAČUN"
            Case 2
                innString = "MAL.RAČUN"
            Case 3
                innString = "AVANS"
        End Select
        Return innString
    End Function

    ''' <summary>
    ''' Expects the extension with its leading dot and not Nothing; matching ignores case, and
    ''' anything unlisted falls back to the generic binary type.
    ''' </summary>
    Public Function DajMimeType(ByVal ekstenzija As String) As String
        Dim innString As String = String.Empty
        Select Case ekstenzija.ToLower()
            Case ".au" : innString = "audio/basic"
            Case ".avi" : innString = "video/avi"
            Case ".bmp" : innString = "image/bmp"
            Case ".bz2" : innString = "application/x-bzip2"
            Case ".css" : innString = "text/css"
            Case ".dtd" : innString = "application/xml-dtd"
            Case ".doc" : innString = "application/msword"
            Case ".docx" : innString = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".dotx" : innString = "application/vnd.openxmlformats-officedocument.wordprocessingml.template"
            Case ".es" : innString = "application/ecmascript"
            Case ".exe" : innString = "application/octet-stream"
            Case ".gif" : innString = "image/gif"
            Case ".gz" : innString = "application/x-gzip"
            Case ".hqx" : innString = "application/mac-binhex40"
            Case ".html" : innString = "text/html"
            Case ".jar" : innString = "application/java-archive"
            Case ".jpg", ".jpeg" : innString = "image/jpeg"
            Case ".js" : innString = "application/x-javascript"
            Case ".midi" : innString = "audio/x-midi"
            Case ".mp3" : innString = "audio/mpeg"
            Case ".mpeg" : innString = "video/mpeg"
            Case ".ogg" : innString = "application/ogg"
            Case ".pdf" : innString = "application/pdf"
            Case ".pl" : innString = "application/x-perl"
            Case ".png", ".x-png" : innString = "image/png"
            Case ".potx" : innString = "application/vnd.openxmlformats-officedocument.presentationml.template"
            Case ".ppsx" : innString = "application/vnd.openxmlformats-officedocument.presentationml.slideshow"
            Case ".ppt" : innString = "application/vnd.ms-powerpoint"
            Case ".pptx" : innString = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".ps" : innString = "application/postscript"
            Case ".qt" : innString = "video/quicktime"
            Case ".ra", ".ram" : innString = "audio/x-pn-realaudio"
            Case ".rdf" : innString = "application/rdf"
            Case ".rtf" : innString = "application/rtf"
            Case ".sgml" : innString = "text/sgml"
            Case ".sit" : innString = "application/x-stuffit"
            Case ".sldx" : innString = "application/vnd.openxmlformats-officedocument.presentationml.slide"
            Case ".svg" : innString = "image/svg+xml"
            Case ".swf" : innString = "application/x-shockwave-flash"
            Case ".tar.gz" : innString = "application/x-tar"
            Case ".tgz" : innString = "application/x-tar"
            Case ".tiff" : innString = "image/tiff"
            Case ".tsv" : innString = "text/tab-separated-values"
            Case ".txt" : innString = "text/plain"
            Case ".wav" : innString = "audio/wav"
            Case ".xlam" : innString = "application/vnd.ms-excel.addin.macroEnabled.12"
            Case ".xls", ".xlsb" : innString = "application/vnd.ms-excel"
            Case ".xlsx" : innString = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".xltx" : innString = "application/vnd.openxmlformats-officedocument.spreadsheetml.template"
            Case ".xml" : innString = "application/xml"
            Case ".zip" : innString = "application/zip"
            Case Else : innString = "application/octet-stream"
        End Select
        Return innString
    End Function

    ''' <summary>
    ''' Joins the parts as "street, postcode city", e.g. "Ilica 1", "10000", "Zagreb" become "Ilica
    ''' 1, 10000 Zagreb" before FormatXml is applied.
    ''' </summary>
    Public Function TDUAdresaOneLine(ByVal strAdresa As String, ByVal strPosta As String, ByVal strSjediste As String) As String
        Return Baza.Module1.FormatXml(strAdresa & ", " & strPosta & " " & strSjediste)
    End Function

    ''' <summary>
    ''' Status codes grouped so callers can test a payment status for membership in the rejected or
    ''' the completed set.
    ''' </summary>
    Public ePaymentRejectedStatuses As String() = New String() {"BLCK", "CANC", "RJCT"}
    Public ePaymentDoneStatuses As String() = New String() {"ACCC", "ACSC"}

    ''' <summary>
    ''' Base service addresses kept as public fields so they can be read or replaced at run time.
    ''' </summary>
    Public MojERacunBaseUrl As String = "https://www.moj-eracun.hr/"
    Public EPoslovanjeBaseUrl As String = "https://eracun.eposlovanje.hr/"
    Public FinaBaseUrl As String = "https://cis.porezna-uprava.hr:8509/FiskalizacijaService"

    Public Function CheckOIB(ByVal OIB As String) As Boolean
        If String.IsNullOrWhiteSpace(OIB) Then Return False

        ' Any two leading letters are stripped, not only a specific country code, before the
        ' 11-digit length check.
        Dim oib_temp As String = OIB.Trim()
        ' Remove a two-letter country prefix (e.g. 'HR') if present
        If oib_temp.Length >= 2 AndAlso Char.IsLetter(oib_temp(0)) AndAlso Char.IsLetter(oib_temp(1)) Then
            oib_temp = oib_temp.Substring(2)
        End If

        If oib_temp.Length <> 11 Then Return False

        Dim x As Long
        ' The TryParse only guards against non-numeric text; the digits themselves are read one by
        ' one below.
        If Not Long.TryParse(oib_temp, x) Then Return False

        ' Running check over the first ten digits: add the digit, take mod 10 with 0 becoming 10,
        ' double, take mod 11. E.g. starting at 10 with digit 6 gives 16 mod 10 = 6, doubled 12,
        ' mod 11 = 1; then digit 9 gives 10 mod 10 = 0 → 10, doubled 20, mod 11 = 9.
        Dim a As Integer = 10
        For i As Int16 = 0 To 9
            a += CInt(oib_temp.Substring(i, 1))
            a = a Mod 10
            If a = 0 Then a = 10
            a *= 2
            a = a Mod 11
        Next

        ' The expected eleventh digit is 11 minus the final value, with 10 mapped to 0; a final
        ' value of 3 expects 8, and a final value of 1 expects 0.
        Dim kontrolni As Integer = 11 - (a)
        If kontrolni = 10 Then kontrolni = 0

        Return kontrolni = CInt(oib_temp.Substring(10, 1))
    End Function

    ''' <summary>
    ''' Requires non-empty OIB, Adresa, Mjesto, Posta and Drzava columns, a valid OIB, and a house
    ''' number containing at least one digit; a Nothing row returns False because vrati starts
    ''' False.
    ''' </summary>
    Public Function ProvijeraERacuniPartner(ByVal redak As DataRow) As Boolean
        Dim vrati As Boolean
        If redak IsNot Nothing Then
            If redak("OIB").ToString.Length = 0 OrElse redak("Adresa").ToString.Length = 0 OrElse redak("Mjesto").ToString.Length = 0 OrElse redak("Posta").ToString.Length = 0 OrElse redak("Drzava").ToString.Length = 0 Then
                vrati = False
            Else
                If CheckOIB(redak("OIB").ToString) Then
                    vrati = True
                Else
                    vrati = False
                End If
            End If
        End If
        ' The house number is the text after the last space of Adresa: "Ilica 12a" passes because
        ' "12a" has a digit, while "Ilica" alone gives an empty number and fails.
        If vrati Then
            Dim kucniBroj As String = DajAdresaSubstring(redak("Adresa").ToString, False)
            If kucniBroj.Length = 0 Then
                vrati = False
            Else
                Dim kucniBrojTrim As String = kucniBroj.Trim()
                Dim imaZnamenku As Boolean = False
                For Each znak As Char In kucniBrojTrim
                    If Char.IsDigit(znak) Then
                        imaZnamenku = True
                        Exit For
                    End If
                Next
                If Not imaZnamenku Then
                    vrati = False
                End If
            End If
        End If
        Return vrati
    End Function

    ''' <summary>
    ''' Returns True when there is no row or its ElectronicID is empty, and False as soon as an
    ''' ElectronicID has been recorded.
    ''' </summary>
    Public Function ProvijeraERacuniMozeStatus(ByVal redak As DataRow) As Boolean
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
    ''' The unit passes only when exactly one TablaMjere row has this Naziv and it has an XMLOznaka;
    ''' no match or duplicate names give False.
    ''' </summary>
    Public Function EDokumentProvjeriMjeru(ByVal NazivMjera As String, ByVal mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then kGlavna = mGlavna

        Dim vrati As Boolean
        Dim Red() As DataRow
        ' Single quotes are doubled so a name containing an apostrophe cannot break the DataTable
        ' filter expression.
        Red = kGlavna.TablaMjere.Select("Naziv = '" & Replace(NazivMjera, "'", "''") & "'")
        If Red.Length = 1 Then
            If Red(0)("XMLOznaka").ToString.Length > 0 Then
                vrati = True
            End If
        End If
        Return vrati
    End Function

    ''' <summary>
    ''' Returns True on every path; when the unit is unmatched, ambiguous or has no XMLOznaka,
    ''' unitCode gets the fixed fallback "H87" instead of failing.
    ''' </summary>
    Public Function EDokumentPopuniMjeru(ByVal RedakArtikal As DataRow, ByVal NazivMjera As String, ByVal mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then kGlavna = mGlavna
        Dim vrati As Boolean = True
        Dim Red() As DataRow
        Red = kGlavna.TablaMjere.Select("Naziv = '" & Replace(NazivMjera, "'", "''") & "'")
        If Red.Length = 1 Then
            If Red(0)("XMLOznaka").ToString.Length > 0 Then
                RedakArtikal("unitCode") = Red(0)("XMLOznaka")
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
    ''' Same steps as EDokumentPopuniPorez: resolve the tax rate's XMLOznaka to a category, write
    ''' category and total rate, add an exemption reason for E, AE and O, then copy scheme metadata
    ''' only on success.
    ''' </summary>
    Public Function EAvansDokumentPopuniPorez(ByVal Redak As DataRow, ByVal IDPorez As Integer, ByVal popuniti As Boolean, ByVal mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then kGlavna = mGlavna
        Dim vrati As Boolean = True
        Dim Red() As DataRow
        Red = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)

        Dim descriptor As DataRow = Nothing
        Dim resolvedCategoryId As String = Nothing

        If Red.Length = 1 Then
            Dim configuredBinding As String = Convert.ToString(Red(0)("XMLOznaka"))
            If configuredBinding.Length > 0 AndAlso TryResolveTaxCategory(configuredBinding, resolvedCategoryId, descriptor) Then
                ' CategoryID and POREZ_STOPA are written before the reason check, so they remain
                ' on the row even when the method later returns False.
                Redak("CategoryID") = resolvedCategoryId
                Redak("POREZ_STOPA") = Red(0)("StopaUkupno")
                If resolvedCategoryId.Equals("E", StringComparison.OrdinalIgnoreCase) OrElse resolvedCategoryId.Equals("AE", StringComparison.OrdinalIgnoreCase) OrElse resolvedCategoryId.Equals("O", StringComparison.OrdinalIgnoreCase) Then
                    Dim exemptionReason As String = Red(0)("XMLReason").ToString().Trim()
                    ' AE falls back to the reverse-charge text when no reason is configured; E and
                    ' O have no fallback and fail without one.
                    If resolvedCategoryId.Equals("AE", StringComparison.OrdinalIgnoreCase) AndAlso exemptionReason.Length = 0 Then
                        exemptionReason = PpoTaxExemptionReason
                    End If
                    If exemptionReason.Length > 0 Then
                        Redak("XMLReason") = exemptionReason
                    Else
                        vrati = False
                    End If
                End If
            Else
                vrati = False
            End If
        Else
            vrati = False
        End If

        If vrati Then
            ApplyTaxTypeMetadata(Redak, descriptor)
        End If

        Return vrati
    End Function

    ''' <summary>
    ''' Checks a tax rate without changing any row; oznakaPorez receives the resolved category even
    ''' when the result is False because an O or E rate lacks an XMLReason. AE needs no reason here
    ''' since the fill methods supply a default.
    ''' </summary>
    Public Function EDokumentProvjeriPorez(ByVal IDPorez As Integer, ByVal mGlavna As Baza.Glavna, ByRef oznakaPorez As String) As Boolean
        If kGlavna Is Nothing Then kGlavna = mGlavna
        oznakaPorez = String.Empty
        Dim vrati As Boolean = True
        Dim Red() As DataRow
        Red = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If Red.Length = 1 Then
            Dim configuredBinding As String = Convert.ToString(Red(0)("XMLOznaka"))
            Dim descriptorTemp As DataRow = Nothing
            Dim categoryIdTemp As String = Nothing
            If configuredBinding.Length > 0 AndAlso TryResolveTaxCategory(configuredBinding, categoryIdTemp, descriptorTemp) Then
                oznakaPorez = categoryIdTemp
                ' Case-sensitive comparison is enough because category IDs come from the built-in
                ' table, which stores them in upper case.
                If (categoryIdTemp = "O" OrElse categoryIdTemp = "E") AndAlso Red(0)("XMLReason").ToString.Length = 0 Then
                    vrati = False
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
    ''' Requires exactly one TablaPorezi row with this ID whose XMLOznaka resolves through
    ''' TryResolveTaxCategory; zero or several rows, an empty binding or an unknown value all give
    ''' False.
    ''' </summary>
    Public Function EDokumentPopuniPorez(ByVal Redak As DataRow, ByVal IDPorez As Integer, ByVal mGlavna As Baza.Glavna) As Boolean
        If kGlavna Is Nothing Then kGlavna = mGlavna
        Dim vrati As Boolean = True
        Dim Red() As DataRow
        Red = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)

        Dim descriptor As DataRow = Nothing
        Dim resolvedCategoryId As String = Nothing

        If Red.Length = 1 Then
            Dim configuredBinding As String = Convert.ToString(Red(0)("XMLOznaka"))
            If configuredBinding.Length > 0 AndAlso TryResolveTaxCategory(configuredBinding, resolvedCategoryId, descriptor) Then
                Redak("CategoryID") = resolvedCategoryId
                Redak("POREZ_STOPA") = Red(0)("StopaUkupno")
                If resolvedCategoryId.Equals("E", StringComparison.OrdinalIgnoreCase) OrElse resolvedCategoryId.Equals("AE", StringComparison.OrdinalIgnoreCase) OrElse resolvedCategoryId.Equals("O", StringComparison.OrdinalIgnoreCase) Then
                    Dim exemptionReason As String = Red(0)("XMLReason").ToString().Trim()
                    If resolvedCategoryId.Equals("AE", StringComparison.OrdinalIgnoreCase) AndAlso exemptionReason.Length = 0 Then
                        exemptionReason = PpoTaxExemptionReason
                    End If
                    If exemptionReason.Length > 0 Then
                        Redak("XMLReason") = exemptionReason
                    Else
                        vrati = False
                    End If
                End If
            Else
                vrati = False
            End If
        Else
            vrati = False
        End If

        If vrati Then
            ' Scheme metadata comes from the matched descriptor, so a binding of "S" copies the
            ' first S row's CategoryName, HR:PDV25, whatever the actual rate.
            ApplyTaxTypeMetadata(Redak, descriptor)
        End If

        Return vrati
    End Function

    ''' <summary>
    ''' Copies the EAN column named in company options when artikal is "0" or "1", otherwise clears
    ''' GTIN; any exception, such as a missing column, also clears it. The return value is always 0.
    ''' </summary>
    Public Function EDokumentPopuniGTIN(ByVal RedakArtikalZaXML As DataRow, ByVal RedakArtikalZaPrintanje As DataRow, ByVal mOpcijeTvrtka As Tipovi.OpcijeTvrtka) As Byte
        If kOpcijeTvrtka Is Nothing Then kOpcijeTvrtka = mOpcijeTvrtka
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
    ''' Each character the platform reports as invalid in file names becomes an underscore, e.g.
    ''' "a:b" becomes "a_b" where ':' is invalid.
    ''' </summary>
    Public Function SanitizeFileName(ByVal fileName As String) As String
        Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars()
        Dim sanitizedFileName As String = fileName
        For Each invalidChar As Char In invalidChars
            sanitizedFileName = sanitizedFileName.Replace(invalidChar.ToString(), "_")
        Next

        Return sanitizedFileName
    End Function

    ''' <summary>
    ''' Converts any accepted form to its CategoryName: "PDV 13%" gives "HR:PDV13", "S" gives
    ''' "HR:PDV25"; unrecognised values are returned unchanged.
    ''' </summary>
    Public Function NormalizeTaxTypeBindingValue(ByVal value As String) As String
        Dim descriptor As DataRow = Nothing
        If TryGetTaxTypeDescriptor(value, descriptor) Then
            Return Convert.ToString(descriptor("CategoryName"))
        End If
        Return value
    End Function

    ''' <summary>
    ''' Convenience overload for callers that need only the category ID and not the descriptor row.
    ''' </summary>
    Public Function TryResolveTaxCategory(ByVal bindingValue As String, ByRef categoryId As String) As Boolean
        Dim descriptor As DataRow = Nothing
        Return TryResolveTaxCategory(bindingValue, categoryId, descriptor)
    End Function

    ''' <summary>
    ''' Succeeds only when a descriptor is found and its CategoryID is non-empty; on a miss
    ''' categoryId is reset to Nothing.
    ''' </summary>
    Public Function TryResolveTaxCategory(ByVal bindingValue As String, ByRef categoryId As String, ByRef descriptor As DataRow) As Boolean
        If Not TryGetTaxTypeDescriptor(bindingValue, descriptor) Then
            categoryId = Nothing
            Return False
        End If

        categoryId = Convert.ToString(descriptor("CategoryID"))
        Return Not String.IsNullOrEmpty(categoryId)
    End Function

    ''' <summary>
    ''' Blank input fails before the table is touched; otherwise the table is built if needed and
    ''' the trimmed value is tried as CategoryName, then CategoryID, then DisplayName, so a value
    ''' matching several columns resolves by the first.
    ''' </summary>
    Private Function TryGetTaxTypeDescriptor(ByVal value As String, ByRef descriptor As DataRow) As Boolean
        descriptor = Nothing
        If String.IsNullOrWhiteSpace(value) Then Return False

        InicijalizirajTablicuTaxType()
        Dim trimmed As String = value.Trim()

        descriptor = FindTaxTypeDescriptor("CategoryName", trimmed)
        If descriptor Is Nothing Then
            descriptor = FindTaxTypeDescriptor("CategoryID", trimmed)
        End If
        If descriptor Is Nothing Then
            descriptor = FindTaxTypeDescriptor("DisplayName", trimmed)
        End If

        Return descriptor IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the first row in table order whose column equals the value ignoring case, or Nothing
    ''' when there is no table or no match.
    ''' </summary>
    Private Function FindTaxTypeDescriptor(ByVal columnName As String, ByVal expectedValue As String) As DataRow
        If _TablicaTaxType Is Nothing Then Return Nothing

        For Each row As DataRow In _TablicaTaxType.Rows
            Dim candidate As String = Convert.ToString(row(columnName))
            If candidate IsNot Nothing AndAlso String.Equals(candidate, expectedValue, StringComparison.OrdinalIgnoreCase) Then
                Return row
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing when either row is Nothing; the target row must already have CategoryName,
    ''' SchemeName and SchemeTaxTypeCode columns.
    ''' </summary>
    Private Sub ApplyTaxTypeMetadata(ByVal targetRow As DataRow, ByVal descriptor As DataRow)
        If targetRow Is Nothing OrElse descriptor Is Nothing Then Return
        targetRow("CategoryName") = descriptor("CategoryName")
        targetRow("SchemeName") = descriptor("SchemeName")
        targetRow("SchemeTaxTypeCode") = descriptor("SchemeTaxTypeCode")
    End Sub

End Module
