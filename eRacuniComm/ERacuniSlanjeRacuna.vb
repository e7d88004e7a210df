' Builds three in-memory tables that describe outgoing invoices: document headers, tax summaries
' and line items. It fills extra reference fields on the headers from the local SQLite
' ERacuniDodatno table. It sends a prepared XML payload through the connector library for the
' chosen provider. When a send returns a non-empty electronic ID, the result is inserted into the
' ERacuni table, mirrored into the shared ERacuni object's document table when one was given, and
' marked with POSLANO = 1 on the header row. A separate routine exchanges a user name and password
' for a provider API key.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ERacunConnector
Imports ERacunConnector.Models
Imports System.Data.SQLite


Public Class ERacuniSlanjeRacuna

    ''' <summary>
    ''' Header table with one row per invoice, filled by callers before sending. Its RBR column is
    ''' what DodajRedakRacun uses to find the row to mark as sent.
    ''' </summary>
    Public Property TablicaDokumenti() As DataTable
    ''' <summary>
    ''' Shared document table owner. It is Nothing when the parameterless constructor is used, and
    ''' then DodajRedakRacun skips the mirroring step and only updates this object's rows.
    ''' </summary>
    Private eRacunBaza As ERacuni
    ''' <summary>
    ''' Outcome of the latest SaljiXMLInvoiceAsync call. It is reset to Nothing at the start of each
    ''' send and stays Nothing when the payload is empty or the local save fails.
    ''' </summary>
    Public Property SendResponse() As SendInvoiceResult
    Public Property TablicaPorezi() As DataTable
    Public Property TablicaArtikli() As DataTable

    ''' <summary>
    ''' Creates fresh tables and replaces any existing ones, so rows added earlier are lost if this
    ''' runs again. The column names must match the names read later by DodajRedakRacun,
    ''' SpremiRedakRacunUBazu and PopuniDodatno. The Byte result is always 0.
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
            ' POSLANO is the sent flag. It is non-null with default 0, so a new row starts as
            ' unsent, and only DodajRedakRacun sets it to 1.
            .Add("POSLANO", GetType(Integer))
            .Add("Vrsta", GetType(String))
            .Item("POSLANO").AllowDBNull = False
            .Item("POSLANO").DefaultValue = 0
            ' With the default seed and step, RBR numbers rows 0, 1, 2 in the order they are
            ' added. This gives DodajRedakRacun a key that stays unique even when IDDokument
            ' values repeat across document kinds.
            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
            .Add("StariElectronicID", GetType(String))
            .Add("OperaterNaziv", GetType(String))
            .Add("OperaterOIB", GetType(String))
            ' The amount columns are made non-null with a default of 0 so the expression column
            ' below always gets numbers.
            .Item("POPUST").AllowDBNull = False
            .Item("IZNOS_BEZ_POREZA").AllowDBNull = False
            .Item("IZNOS_POREZA").AllowDBNull = False
            .Item("IZNOS_UKUPNO").AllowDBNull = False
            .Item("POPUST").DefaultValue = 0
            .Item("IZNOS_BEZ_POREZA").DefaultValue = 0
            .Item("IZNOS_POREZA").DefaultValue = 0
            .Item("IZNOS_UKUPNO").DefaultValue = 0
            ' Computed, read-only column that DataTable keeps up to date, for example
            ' IZNOS_BEZ_POREZA 100 plus POPUST 5 gives 105.
            .Add("IZNOS_BEZ_POREZA_I_POPUSTA", GetType(Decimal), "IZNOS_BEZ_POREZA + POPUST")
            .Add("CopyIndicator", GetType(Integer))
            .Add("StornoRacunBroj", GetType(String))
            .Add("StornoRacunDatum", GetType(Date))
            .Add("StornoFiskalniBroj", GetType(String))

        End With
        ' Tax summary rows, one per rate, linked to a header through IDDokument. Their RBR
        ' auto-numbers like the header's.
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
        ' Line item rows linked to a header through IDDokument. Unlike the other two tables, RBR
        ' here is a plain column with no auto-numbering, so whoever adds rows must set it.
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


        Return 0

    End Function

    ''' <summary>
    ''' Creates the tables without a shared ERacuni object, so sending saves to the database and
    ''' this object's rows but mirrors nothing.
    ''' </summary>
    Public Sub New()
        InicijalizirajTablice()
    End Sub
    ''' <summary>
    ''' Keeps the shared ERacuni object so each successful send also appears in its
    ''' TablicaDokumenti.
    ''' </summary>
    Public Sub New(m_eRacuniBaza As ERacuni)
        InicijalizirajTablice()
        eRacunBaza = m_eRacuniBaza
    End Sub
    ''' <summary>
    ''' Runs after a provider has accepted the invoice. It returns False only when the database
    ''' insert throws. Once the insert succeeds it returns True even if the in-memory refresh fails,
    ''' because the record is already stored, and the user is told not to send again.
    ''' </summary>
    Private Function DodajRedakRacun(ByVal VrstaDokument As Integer, ByVal ElectronicID As String, ByVal StatusDokument As Integer, ByVal DatumObrade As DateTime, ByVal provider As ProviderType, ByVal redakRacun As DataRow) As Boolean
        Using dijag = DijagnostikaERacuna.Pocni("SlanjeRacuna.DodajRedakRacun", "")
            Dim IDDokument As Long
            Try
                ' The database write comes first. The in-memory rows are touched only after it
                ' succeeds, so a failed save never shows an invoice as sent.
                IDDokument = SpremiRedakRacunUBazu(kOpcijeLokalno.ConnectionString, VrstaDokument, ElectronicID, StatusDokument, DatumObrade, provider, redakRacun)
            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                MsgBox(ex.Message)
                Return False
            End Try


            ' Kod uspješnog slanja spremamo promjene i u dataset
            '3.10.2018
            Try
                redakRacun.Item("POSLANO") = 1
                Dim dodajNoviRedak = True
                If Not (eRacunBaza Is Nothing) Then
                    Dim newrow As DataRow
                    Dim redoviStarogId() As DataRow
                    ' A copy ("1") always gets a new row, even when it carries an old electronic
                    ' ID. This matches SpremiRedakRacunUBazu, which deletes the old database
                    ' record only for non-copies.
                    If redakRacun("CopyIndicator").ToString = "1" Then
                        newrow = eRacunBaza.TablicaDokumenti.NewRow()
                    Else
                        ' A replacement invoice reuses the shared-table row that holds the old
                        ' electronic ID and overwrites it in place. This mirrors the DELETE plus
                        ' INSERT done in the database. If no such row exists, a new one is added.
                        If redakRacun("StariElectronicID").ToString.Length > 0 Then
                            redoviStarogId = eRacunBaza.TablicaDokumenti.Select("ElectronicID = '" & redakRacun.Item("StariElectronicID") & "'")
                            If redoviStarogId.Length > 0 Then
                                newrow = redoviStarogId(0)
                                dodajNoviRedak = False
                            Else
                                newrow = eRacunBaza.TablicaDokumenti.NewRow()
                            End If
                        Else
                            newrow = eRacunBaza.TablicaDokumenti.NewRow()
                        End If
                    End If
                    ' ID receives the rowid returned by last_insert_rowid, so the in-memory row
                    ' points to the database row just inserted.
                    newrow.Item("ID") = IDDokument
                    newrow.Item("IDDokument") = redakRacun.Item("IDDokument")
                    newrow.Item("VrstaDokumenta") = VrstaDokument
                    newrow.Item("StatusDokumenta") = StatusDokument
                    newrow.Item("DatumObrade") = DatumObrade
                    newrow.Item("NAZIV_SENDER") = redakRacun("NAZIV_SENDER").ToString()
                    newrow.Item("OIB_SENDER") = redakRacun("OIB_SENDER").ToString
                    newrow.Item("MAIL_SENDER") = redakRacun("MAIL_SENDER").ToString
                    newrow.Item("NAZIV_PRIMATELJ") = redakRacun("NAZIV_PRIMATELJ").ToString()
                    newrow.Item("OIB_PRIMATELJ") = redakRacun("OIB_PRIMATELJ").ToString
                    newrow.Item("MAIL_PRIMATELJ") = redakRacun("MAIL_PRIMATELJ").ToString
                    newrow.Item("BROJ_RACUNA") = redakRacun("BROJ_RACUNA").ToString()
                    newrow.Item("DATUM_RACUNA") = redakRacun("DATUM_RACUNA").ToString()
                    newrow.Item("VRIJEME_RACUNA") = redakRacun("VRIJEME_RACUNA").ToString()
                    newrow.Item("FILE_NAME") = System.IO.Path.GetFileName(redakRacun("FULL_FILE_NAME").ToString())
                    newrow.Item("ElectronicID") = ElectronicID
                    ' This is the same CDate expression used for the insert, so it has already
                    ' parsed there. Parsing follows the current culture's date format.
                    newrow.Item("DatumDokumenta") = CDate(redakRacun("DATUM_RACUNA").ToString & " " & redakRacun("VRIJEME_RACUNA").ToString)
                    newrow.Item("Iznos") = redakRacun("IZNOS_UKUPNO")
                    ' DataTable looks up columns by name without regard to case when there is no
                    ' exact match, so "Valuta" finds the VALUTA column.
                    newrow.Item("Valuta") = redakRacun("Valuta").ToString
                    newrow.Item("CopyIndicator") = redakRacun("CopyIndicator")
                    newrow.Item("KolonaNaziv") = newrow.Item("NAZIV_PRIMATELJ")
                    newrow.Item("KolonaOIB") = newrow.Item("OIB_PRIMATELJ")
                    newrow.Item("KolonaMail") = newrow.Item("MAIL_PRIMATELJ")
                    ' A reused row gets AcceptChanges so the overwritten values become its
                    ' original state and it does not show as modified. A new row is added to the
                    ' shared table instead.
                    If Not dodajNoviRedak Then
                        newrow.AcceptChanges()
                    Else
                        eRacunBaza.TablicaDokumenti.Rows.Add(newrow)
                    End If
                End If

                ' Marks the matching row of this object's own table as sent. Nothing changes when
                ' zero or several rows share that RBR.
                Dim rows() As DataRow = _TablicaDokumenti.Select("RBR = " & redakRacun("RBR").ToString())
                If rows.Length = 1 Then
                    rows(0).Item("POSLANO") = 1
                End If

            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                MsgBox("eRačun je poslan i status je spremljen u bazu, ali osvježavanje prikaza nije uspjelo. " &
            "Ponovno otvorite pregled; nemojte ponovno slati račun." & vbCrLf & ex.Message,
            MsgBoxStyle.Exclamation)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts one ERacuni record and returns its rowid. For a non-copy that replaces an earlier
    ''' invoice, it first deletes the record holding the old electronic ID, and the delete and
    ''' insert share one transaction so both apply or neither does. The Object from ExecuteScalar is
    ''' converted to Long on return.
    ''' </summary>
    Private Function SpremiRedakRacunUBazu(connectionString As String, ByVal VrstaDokument As Integer, ByVal ElectronicID As String, ByVal StatusDokument As Integer, ByVal DatumObrade As DateTime, ByVal provider As ProviderType, ByVal redakRacun As DataRow) As Long
        Using dijag = DijagnostikaERacuna.Pocni("SlanjeRacuna.SpremiRedakRacunUBazu",
            DijagnostikaERacuna.Baza(connectionString) & " document_id=" & redakRacun.Item("IDDokument").ToString())

            Using db As SQLiteConnection = New SQLiteConnection(connectionString)

                DijagnostikaERacuna.Izvrsi("SlanjeRacuna.SpremiRedakRacunUBazu.db.Open", AddressOf db.Open, DijagnostikaERacuna.Baza(db.ConnectionString))

                ' Add data to the database.
                Dim sql As String =
                "INSERT INTO ERacuni (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, " &
                "BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci, Iznos, Valuta, eProvider, CopyIndicator) " &
                "VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, " &
                "@BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade,@Privitci, @Iznos, @Valuta, @eProvider, @CopyIndicator);" &
                "SELECT last_insert_rowid()"

                Using command As SQLiteCommand = New SQLiteCommand(sql, db)

                    With command.Parameters
                        .AddWithValue("@IDDokument", redakRacun.Item("IDDokument"))
                        .AddWithValue("@VrstaDokumenta", VrstaDokument)
                        .AddWithValue("@NazivSender", redakRacun("NAZIV_SENDER").ToString())
                        .AddWithValue("@OIBSender", redakRacun("OIB_SENDER").ToString)
                        .AddWithValue("@MailSender", redakRacun("MAIL_SENDER").ToString)
                        .AddWithValue("@NazivPrimatelj", redakRacun("NAZIV_PRIMATELJ").ToString())
                        .AddWithValue("@OIBPrimatelj", redakRacun("OIB_PRIMATELJ").ToString)
                        .AddWithValue("@MailPrimatelj", redakRacun("MAIL_PRIMATELJ").ToString)
                        .AddWithValue("@BrojDokumenta", redakRacun("BROJ_RACUNA").ToString())
                        .AddWithValue("@DatumDokumenta", CDate(redakRacun("DATUM_RACUNA").ToString & " " & redakRacun("VRIJEME_RACUNA").ToString))
                        .AddWithValue("@FileName", System.IO.Path.GetFileName(redakRacun("FULL_FILE_NAME").ToString()))
                        .AddWithValue("@ElectronicID", ElectronicID)
                        .AddWithValue("@StatusDokumenta", StatusDokument)
                        .AddWithValue("@DatumObrade", DatumObrade)
                        .AddWithValue("@Privitci", redakRacun("Privitci").ToString())
                        .AddWithValue("@eProvider", provider.ToString())
                        .AddWithValue("@Iznos", redakRacun("IZNOS_UKUPNO"))
                        .AddWithValue("@Valuta", redakRacun("VALUTA").ToString)
                        ' CopyIndicator is stored only when it is "1". Any other value, including
                        ' empty or "0", is stored as NULL.
                        If redakRacun.Item("CopyIndicator").ToString.Length > 0 AndAlso redakRacun.Item("CopyIndicator").ToString = "1" Then 'copy flag
                            .AddWithValue("@CopyIndicator", redakRacun.Item("CopyIndicator"))
                        Else
                            .AddWithValue("@CopyIndicator", DBNull.Value)
                        End If
                    End With
                    ' The replacement path runs only when StariElectronicID is not empty and the
                    ' row is not a copy.
                    If redakRacun.Item("StariElectronicID").ToString.Length > 0 AndAlso redakRacun.Item("CopyIndicator").ToString() <> "1" Then
                        Using trans = DijagnostikaERacuna.Izmjeri(Of SQLiteTransaction)("SlanjeRacuna.SpremiRedakRacunUBazu.db.BeginTransaction", AddressOf db.BeginTransaction, "")
                            ' The insert command must be enlisted in the transaction by hand.
                            ' Otherwise it would run outside the transaction that holds the
                            ' delete.
                            command.Transaction = trans

                            Using commandDelete As SQLiteCommand = New SQLiteCommand("DELETE FROM ERacuni WHERE ElectronicID = @StariElectronicID", db, trans)
                                commandDelete.Parameters.AddWithValue("@StariElectronicID", redakRacun("StariElectronicID").ToString())
                                DijagnostikaERacuna.Izmjeri(Of Integer)(
                                    "SlanjeRacuna.SpremiRedakRacunUBazu.db.ExecuteNonQuery.1",
                                    AddressOf commandDelete.ExecuteNonQuery, "")
                            End Using

                            ' If the delete or the insert throws, Commit is never reached, and
                            ' disposing the uncommitted transaction rolls it back, leaving the old
                            ' record in place.
                            Dim indexSent As Long = DijagnostikaERacuna.Izmjeri(Of Object)(
                                "SlanjeRacuna.SpremiRedakRacunUBazu.db.ExecuteScalar.3",
                                AddressOf command.ExecuteScalar, "")
                            DijagnostikaERacuna.Izvrsi("SlanjeRacuna.SpremiRedakRacunUBazu.db.Commit", AddressOf trans.Commit, "")
                            Return indexSent
                        End Using
                    End If
                    ' A plain insert with no delete, committed on its own without an explicit
                    ' transaction.
                    Return DijagnostikaERacuna.Izmjeri(Of Object)(
                        "SlanjeRacuna.SpremiRedakRacunUBazu.db.ExecuteScalar.5",
                        AddressOf command.ExecuteScalar, "")
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes the XML text to file_path and replaces any existing file. StreamWriter's default
    ''' encoding is UTF-8 without a byte-order mark. Any I/O error is shown to the user and turned
    ''' into False.
    ''' </summary>
    Private Function NapraviXmlRacun(ByVal strxml As String, ByVal file_path As String) As Boolean
        Dim return_value As Boolean = True

        Try

            If (System.IO.File.Exists(file_path)) Then
                System.IO.File.Delete(file_path)
            End If

            Dim stream As System.IO.FileStream = System.IO.File.Open(file_path, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Dim writer As System.IO.StreamWriter = New System.IO.StreamWriter(stream)
            writer.Write(strxml)
            ' Closing the writer also flushes and closes the underlying FileStream.
            writer.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
            return_value = False
        End Try
        Return return_value
    End Function
    ''' <summary>
    ''' Fills the reference, delivery and profile fields of the header rows from ERacuniDodatno with
    ''' a single query over all loaded IDDokument values. Only records of the given document kind
    ''' are read, and only rows whose Vrsta matches that kind are updated.
    ''' </summary>
    Public Sub PopuniDodatno(ByVal m_vrsta_racuna As Integer)
        ' With no table or no rows there is no key list to build, so no query is run.
        If _TablicaDokumenti Is Nothing Then Exit Sub
        If _TablicaDokumenti.Rows.Count <= 0 Then Exit Sub
        Dim Redovi_TablicaDokumenti() As DataRow
        Redovi_TablicaDokumenti = _TablicaDokumenti.Select()

        Dim UpitWhere As String
        ' The result of this helper is placed straight after "IN" in the SQL, so it must be a
        ' complete value list built from the IDDokument column.
        UpitWhere = Baza.DajDataRowsSqlIn(Redovi_TablicaDokumenti, "IDDokument")

        Using db As SQLiteConnection = New SQLiteConnection(kOpcijeLokalno.ConnectionString)
            Try
                db.Open()
                Dim sql As String = "SELECT IDDokument, RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, " &
                "DeliveryAdress, ProfileID, HRObracunPDVPoNaplati " &
                "FROM ERacuniDodatno WHERE IDDokument IN " & UpitWhere & " AND VrstaDokument=" & m_vrsta_racuna.ToString
                Dim command As SQLiteCommand = New SQLiteCommand(sql, db)
                ' CloseConnection makes reader.Close also close the connection. The later db.Close
                ' in Finally then has no further effect.
                Dim reader As SQLiteDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
                While reader.Read()
                    Redovi_TablicaDokumenti = _TablicaDokumenti.Select("IDDokument = " & reader.Item("IDDokument").ToString & " AND Vrsta = " & m_vrsta_racuna.ToString)
                    ' The update is skipped unless exactly one header row matches both the ID and
                    ' the document kind, so the values cannot go to the wrong row.
                    If Redovi_TablicaDokumenti.Length <> 1 Then Continue While
                    ' The loop starts at 1 to skip column 0, IDDokument, which is the lookup key
                    ' rather than a value to copy. Fields are copied by name, and a NULL field
                    ' becomes DBNull in the row.
                    For i As Integer = 1 To reader.FieldCount - 1
                        If _TablicaDokumenti.Columns.Contains(reader.GetName(i)) Then
                            Redovi_TablicaDokumenti(0).Item(reader.GetName(i)) = reader.Item(i)
                        End If
                    Next
                End While
                reader.Close()
            Catch ex As Exception
                ' An error only shows a message. Rows updated before the failure keep their new
                ' values.
                MsgBox("Došlo je do greške kod popunjavanja posdataka !" & vbCrLf & "Opis greške : " & ex.Message)
            Finally
                db.Close()
            End Try
        End Using

    End Sub


    ''' <summary>
    ''' Sends one invoice and returns the provider's result, or Nothing. An empty payload returns
    ''' Nothing without any network call. Both supported providers build a connector from the
    ''' company options and pass only the invoice number and XML. A result with an electronic ID is
    ''' saved through DodajRedakRacun. If that save fails, the row is reset to unsent, the result is
    ''' cleared, and the thrown error ends up as a message, so the caller gets Nothing.
    ''' </summary>
    Public Async Function SaljiXMLInvoiceAsync(redakRacun As Data.DataRow, payload As String, provider As ProviderType, VrstaDokument As Integer) As Task(Of SendInvoiceResult)
        Using dijag = DijagnostikaERacuna.Pocni("SlanjeRacuna.SaljiXMLInvoiceAsync",
                "provider=" & provider.ToString & " document_id=" & redakRacun.Item("IDDokument").ToString())
            Dim greskaPoruka As String = "Došlo je do greške kod slanja dokumenta !"
            _SendResponse = Nothing
            Try
                If payload.Length = 0 Then Return _SendResponse
                Using dijagConnector = DijagnostikaERacuna.Pocni("SlanjeRacuna.http.SendInvoice", "provider=" & provider.ToString())
                    Select Case provider
                        Case eRacunConnector.ProviderType.ePoslovanje
                            Dim connector = ConnectorFactory.KreirajKonektor(kOpcijeTvrtka)
                            Me._SendResponse = Await connector.SendInvoiceAsync(
                                New InvoicePayload() With {.InvoiceNumber = redakRacun("BROJ_RACUNA").ToString(), .PayloadXml = payload}, Nothing)

                        Case eRacunConnector.ProviderType.MojERacun
                            Dim connector = ConnectorFactory.KreirajKonektor(kOpcijeTvrtka)
                            Me._SendResponse = Await connector.SendInvoiceAsync(
                                New InvoicePayload() With {.InvoiceNumber = redakRacun("BROJ_RACUNA").ToString(), .PayloadXml = payload}, Nothing)
                        Case Else
                            Throw New InvalidOperationException("Nepodržani provider.")
                    End Select

                End Using

                ' A response without an electronic ID is returned to the caller but not saved, and
                ' the row stays unsent.
                If Not _SendResponse Is Nothing AndAlso _SendResponse.ElectronicId.Length > 0 Then
                    ' When the provider gives no unified status code, the record is stored with
                    ' the Sent status value.
                    Dim statusBroj As Integer = _SendResponse.UnifiedStatusCode.GetValueOrDefault(InvoiceStatusMapper.Sent)
                    If Not DodajRedakRacun(VrstaDokument, _SendResponse.ElectronicId, statusBroj, Date.Now, provider, redakRacun) Then
                        redakRacun.Item("POSLANO") = 0
                        _SendResponse = Nothing
                        Throw New InvalidOperationException("eRačun je poslan, ali status nije spremljen u lokalnu bazu. Provjerite status kod pružatelja usluge prije ponovnog slanja.")
                    End If
                End If

            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                Try
                    Dim errMsg = ex.Message
                    ' Only messages that start with this provider name are searched for an
                    ' embedded JSON body. All other errors fall through to the generic message
                    ' below.
                    If errMsg.StartsWith("ePoslovanje", StringComparison.OrdinalIgnoreCase) Then

                        Dim needle = "Response:"
                        Dim idx = errMsg.IndexOf(needle, StringComparison.OrdinalIgnoreCase)
                        ' This requires at least one character after "Response:" before treating
                        ' the rest as JSON.
                        If idx > -1 AndAlso idx + needle.Length < errMsg.Length Then
                            Dim jsonPart = errMsg.Substring(idx + needle.Length).Trim()

                            Dim errorText As String = String.Empty
                            Dim detailsText As String = String.Empty

                            ' Only string-typed "error" and "details" fields are read. Malformed
                            ' JSON is just logged, both texts stay empty, and the generic message
                            ' is shown instead.
                            Try
                                Dim obj = JToken.Parse(jsonPart)
                                Dim errTok = obj("error")
                                Dim detTok = obj("details")

                                If errTok IsNot Nothing AndAlso errTok.Type = JTokenType.String Then
                                    errorText = errTok.ToString()
                                End If
                                If detTok IsNot Nothing AndAlso detTok.Type = JTokenType.String Then
                                    detailsText = detTok.ToString()
                                End If
                            Catch ex2 As Exception
                                DijagnostikaERacuna.Greska(ex2)
                            End Try
                            If Not String.IsNullOrWhiteSpace(detailsText) Then
                                ' The details text is split on semicolons and line breaks. Each
                                ' part is cut at the first "Trace", and empty parts and exact
                                ' duplicates are dropped. For example, "A missing; Trace 42;A
                                ' missing" becomes just "A missing", because "Trace 42" is cut to
                                ' empty.
                                Dim parts = detailsText.Split(New Char() {";"c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                                Dim uniq As New HashSet(Of String)(StringComparer.Ordinal)

                                For Each p0 In parts
                                    Dim p = If(p0, String.Empty).Trim()
                                    If p.Length = 0 Then Continue For

                                    Dim ti = p.IndexOf("Trace", StringComparison.OrdinalIgnoreCase)
                                    If ti >= 0 Then
                                        p = p.Substring(0, ti).Trim()
                                    End If

                                    If p.Length > 0 Then uniq.Add(p)
                                Next

                                If uniq.Count > 0 Then
                                    detailsText = String.Join(ControlChars.CrLf, uniq)

                                End If
                            End If
                            ' Shows the cleaned details with the provider's error as the title and
                            ' skips the generic message. If no details were found, the full
                            ' exception text is used, and if no error field was found, a fixed
                            ' title is used.
                            If Not String.IsNullOrWhiteSpace(errorText) OrElse Not String.IsNullOrWhiteSpace(detailsText) Then
                                Dim displayDetails As String = detailsText
                                If String.IsNullOrWhiteSpace(displayDetails) Then displayDetails = errMsg

                                Dim displayError As String = errorText
                                If String.IsNullOrWhiteSpace(displayError) Then displayError = "ePoslovanje greška"

                                MsgBox(displayDetails, MsgBoxStyle.Critical, displayError)
                                Return _SendResponse
                            End If
                        End If
                    End If

                    MsgBox(greskaPoruka & vbCrLf & "Opis greške :" & ex.Message)
                Catch ex2A As Exception
                    DijagnostikaERacuna.Greska(ex2A)
                    MsgBox(greskaPoruka & vbCrLf & "Opis greške :" & ex.Message)
                End Try
            End Try

            Return _SendResponse
        End Using
    End Function


    'DODANO 3.11.2025
    'vraca API KEY
    Public Async Function GetApiKeyAsync(provider As eRacunConnector.ProviderType, username As String, password As String) As Task(Of String)
        ' Returns an empty string when the request fails, after showing the provider and the error
        ' text. Callers should treat empty as no key.
        Dim apiKey As String = String.Empty

        Try
            Select Case provider
                Case eRacunConnector.ProviderType.MojERacun
                    ' The key request is sent with the user's credentials and the company OIB and
                    ' software ID from the company options, and with no API key.
                    Dim opts As New eRacunConnector.ProviderOptions() With {
                        .BaseUrl = MojERacunBaseUrl,
                        .ApiKey = String.Empty,
                        .Username = username,
                        .Password = password,
                        .AdditionalSettings = New Dictionary(Of String, String)() From {
                            {"CompanyId", kOpcijeTvrtka.OIB},
                            {"CompanyBu", String.Empty},
                            {"SoftwareId", kOpcijeTvrtka.eSoftwareID}
                        }
                    }

                    Dim moj As eRacunConnector.ERacunConnector = eRacunConnector.ERacunConnector.Create(eRacunConnector.ProviderType.MojERacun, opts)
                    ' ConfigureAwait(False) means the code after the await is not sent back to the
                    ' calling context, so it may run on a thread-pool thread.
                    apiKey = Await moj.GetApiKeyAsync(Nothing).ConfigureAwait(False)

                Case eRacunConnector.ProviderType.ePoslovanje
                    ' This provider is identified by a VatId setting instead of CompanyId and
                    ' CompanyBu. It takes the same user name, password and software ID.
                    Dim opts As New eRacunConnector.ProviderOptions() With {
                        .BaseUrl = EPoslovanjeBaseUrl,
                        .ApiKey = "...",
                        .Username = username,
                        .Password = password,
                        .AdditionalSettings = New Dictionary(Of String, String)() From {
                            {"VatId", kOpcijeTvrtka.OIB},
                            {"SoftwareId", kOpcijeTvrtka.eSoftwareID}
                        }
                    }

                    Dim eposl As eRacunConnector.ERacunConnector = eRacunConnector.ERacunConnector.Create(eRacunConnector.ProviderType.ePoslovanje, opts)
                    apiKey = Await eposl.GetApiKeyAsync(Nothing).ConfigureAwait(False)

                Case Else
                    Throw New InvalidOperationException("Nepodržani provider za dohvat API ključa.")
            End Select
        Catch ex As Exception
            MsgBox("Došlo je do greške kod dohvaćanja API ključa!" & vbCrLf &
           "Provider: " & provider.ToString() & vbCrLf &
           "Opis greške: " & ex.Message,
           MsgBoxStyle.OkOnly)
            apiKey = String.Empty
        End Try

        Return apiKey
    End Function
End Class
