' Builds a throwaway SQLite test database pair in a fixed folder under the machine-wide
' application data directory and fills it with sample records. KreirajTestnuBazu drives the
' sequence: it verifies the folder path, deletes earlier database files, lets the installer
' constructor create fresh files, checks that both exist, then seeds each file.
' PopuniTestnePodatke and PopuniTestneOpcije each open their own connection and write inside one
' transaction, so a failure leaves that file without partial seed data. Only the main database
' path is returned; the options file sits beside it.
Imports System.Data.SQLite
Imports System.IO

Partial Public Class DatabaseSchemaInstaller

    Private imaDodatak As Boolean
    Private strDodatak As String

    ''' <summary>
    ''' Shared read-only path to the test folder, built from the common application data folder plus
    ''' three fixed subfolder names.
    ''' </summary>
    Private Shared ReadOnly TestDatabaseDirectory As String =
        Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "Primjer Soft",
            "InFarkturiranje",
            "TestBaza")

    ''' <summary>
    ''' Must run in this order: guard the path, delete old files, construct the installer, verify
    ''' both files, then seed them. Because deletion comes before construction, the existence checks
    ''' can only pass on files the constructor has just written.
    ''' </summary>
    Public Shared Function KreirajTestnuBazu() As String

        ' The configured folder is compared with a freshly built expected path before anything is
        ' deleted. Full paths are compared with trailing separators removed and case ignored, so
        ' "...\TestBaza\" and "...\testbaza" match. Any other result throws, and no file is
        ' touched.
        Dim targetDirectory = Path.GetFullPath(TestDatabaseDirectory)
        Dim expectedDirectory = Path.GetFullPath(
            Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "Primjer Soft",
                "InFarkturiranje",
                "TestBaza"))

        If Not String.Equals(
            targetDirectory.TrimEnd(Path.DirectorySeparatorChar),
            expectedDirectory.TrimEnd(Path.DirectorySeparatorChar),
            StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Neispravna putanja testne baze.")
        End If

        Directory.CreateDirectory(targetDirectory)
        ObrisiPostojecuTestnuBazu(targetDirectory)

        ' The instance is not used further. Only the constructor's side effect of writing Baza.db
        ' and Jezici.sqlite into targetDirectory matters, and the checks below confirm it.
        Dim installer As New DatabaseSchemaInstaller(0, targetDirectory)

        Dim databasePath = Path.Combine(targetDirectory, "Baza.db")
        Dim optionsPath = Path.Combine(targetDirectory, "Jezici.sqlite")

        If Not File.Exists(databasePath) Then
            Throw New InvalidOperationException("CreateDatabase nije kreirao Baza.db.")
        End If

        If Not File.Exists(optionsPath) Then
            Throw New InvalidOperationException("CreateDatabase nije kreirao Jezici.sqlite.")
        End If

        PopuniTestnePodatke(databasePath)
        PopuniTestneOpcije(optionsPath)

        Return databasePath

    End Function

    ''' <summary>
    ''' Removes each database together with its WAL, shared-memory and rollback-journal sidecars.
    ''' Leftover sidecars could otherwise be applied to the new files. Files that do not exist are
    ''' skipped silently.
    ''' </summary>
    Private Shared Sub ObrisiPostojecuTestnuBazu(targetDirectory As String)

        Dim datotekeZaBrisanje As String() = {
            "Baza.db",
            "Baza.db-wal",
            "Baza.db-shm",
            "Baza.db-journal",
            "Jezici.sqlite",
            "Jezici.sqlite-wal",
            "Jezici.sqlite-shm",
            "Jezici.sqlite-journal"}

        For Each nazivDatoteke In datotekeZaBrisanje
            Dim datoteka = Path.Combine(targetDirectory, nazivDatoteke)

            If File.Exists(datoteka) Then
                ' Attributes are reset first so a read-only file does not make File.Delete throw.
                File.SetAttributes(datoteka, FileAttributes.Normal)
                File.Delete(datoteka)
            End If
        Next

    End Sub

    Private Shared Sub PopuniTestnePodatke(databasePath As String)

        ' Backslashes are turned into forward slashes before the path is placed in the connection
        ' string.
        Dim connectionString = $"Data Source={databasePath.Replace("\", "/")};Version=3;"

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()

            Using transaction = connection.BeginTransaction()
                ' Any exception rolls back every statement in this method and is rethrown, so the
                ' caller sees the original error.
                Try
                    Using command As New SQLiteCommand(connection)
                        command.Transaction = transaction

                        ' INSERT OR REPLACE with fixed IDs overwrites rows that share a key, so
                        ' seeding cannot fail on duplicates. Rows are deliberately incomplete:
                        ' partners lack OIB, address or postal code, or have NULL IsCompany, and
                        ' items lack KPD2025 or use measure 10, whose XMLOznaka is NULL.
                        ' NormativPraviArtikli links normative IDs 1 to 5 with item IDs 1 to 3.
                        command.CommandText =
"INSERT OR REPLACE INTO Mjere (ID, Naziv, XMLOznaka) VALUES (10, 'TEST MJERA BEZ XML ŠIFRE', NULL);" &
"INSERT OR REPLACE INTO Operateri (ID, Ime, Sifra, Lozinka, Ovlast, Aktivan, OIB, Osnovni) VALUES (1, 'Testni operater bez OIB-a', 'proba', '76', 1, 1, '', 1);" &
"INSERT OR REPLACE INTO Partneri (ID, Rabat, Adresa, Mjesto, Naziv, Posta, OIB, Drzava, IDGrupa, OdgodaPlacanja, Aktivan, GDRP, GDRPZasticen, IsCompany) VALUES " &
"(1, 0, 'Testna ulica 1', 'Zagreb', 'TEST PRAVNA OSOBA d.o.o.', '10000', '12345678903', 'Hrvatska', 0, 15, 1, 0, 0, 1)," &
"(2, 0, 'Testna ulica 2', 'Zagreb', 'Testna fizička osoba', '10000', '', 'Hrvatska', 0, 0, 1, 0, 0, 0)," &
"(3, 0, 'Testna ulica 3', 'Zagreb', 'TEST eRAČUN - NEDOSTAJE OIB', '10000', '', 'Hrvatska', 0, 15, 1, 0, 0, 1)," &
"(4, 0, '', 'Zagreb', 'TEST eRAČUN - NEDOSTAJE ADRESA', '10000', '23456789013', 'Hrvatska', 0, 15, 1, 0, 0, 1)," &
"(5, 0, 'Testna ulica 5', 'Zagreb', 'TEST PARTNER - VRSTA NIJE DEFINIRANA', '10000', '34567890125', 'Hrvatska', 0, 15, 1, 0, 0, NULL)," &
"(6, 0, 'Testna ulica 6', 'Zagreb', 'TEST eRAČUN - NEDOSTAJE POŠTA I VRSTA', '', '45678901239', 'Hrvatska', 0, 15, 1, 0, 0, NULL);" &
"INSERT OR REPLACE INTO Artikli (ID, Sifra, Naziv, Cijena, MaloprodajnaCijena, NabCijena, TBP, Grupa, Kolicina, Mjera, Aktivan, IDSkladiste, PocetnoStanje, PocetnaNabavna, KPD2025, UpdatedAt) VALUES " &
"(1, 'TEST-ART-001', 'Testni artikl', 12.3456, 12.3456, 8.7654, 0, 0, 100, 0, 1, 0, 100, 8.7654, 'C10.11.11', CURRENT_TIMESTAMP)," &
"(2, 'TEST-ART-BEZ-KPD-1', 'TEST ARTIKL - BEZ KPD2025 1', 10, 10, 6, 0, 0, 100, 0, 1, 0, 100, 6, NULL, CURRENT_TIMESTAMP)," &
"(3, 'TEST-ART-MJERA-XML', 'TEST ARTIKL - MJERA BEZ XML ŠIFRE', 20, 20, 12, 0, 0, 100, 10, 1, 0, 100, 12, 'C10.11.11', CURRENT_TIMESTAMP);" &
"INSERT OR REPLACE INTO Usluge (ID, Sifra, Naziv, Cijena, MaloprodajnaCijena, tbp, Grupa, Mjera, Aktivan, KPD2025, UpdatedAt) VALUES " &
"(1, 'TEST-USL-001', 'Testna usluga', 33.3333, 33.3333, 0, 1, 1, 1, 'K62.10.22', CURRENT_TIMESTAMP)," &
"(2, 'TEST-USL-BEZ-KPD-1', 'TEST USLUGA - BEZ KPD2025 1', 15, 15, 0, 1, 1, 1, NULL, CURRENT_TIMESTAMP)," &
"(3, 'TEST-USL-MJERA-XML', 'TEST USLUGA - MJERA BEZ XML ŠIFRE', 25, 25, 0, 1, 10, 1, 'K62.10.22', CURRENT_TIMESTAMP);" &
"INSERT OR REPLACE INTO NormativPravi (ID, Sifra, Naziv, IDPorez, IDMjera, Cijena, MaloprodajnaCijena, KPD2025, UpdatedAt) VALUES " &
"(1, 'TEST-NORM-001', 'Testni normativ', 0, 0, 50.5555, 50.5555, 'C10.11.11', CURRENT_TIMESTAMP)," &
"(2, 'TEST-NORM-ISPRAVAN-1', 'TEST NORMATIV - ISPRAVAN 1', 0, 0, 30, 30, 'C10.11.11', CURRENT_TIMESTAMP)," &
"(3, 'TEST-NORM-ISPRAVAN-2', 'TEST NORMATIV - ISPRAVAN 2', 0, 1, 40, 40, 'C10.11.11', CURRENT_TIMESTAMP)," &
"(4, 'TEST-NORM-BEZ-KPD', 'TEST NORMATIV - BEZ KPD2025', 0, 0, 35, 35, NULL, CURRENT_TIMESTAMP)," &
"(5, 'TEST-NORM-MJERA-XML', 'TEST NORMATIV - MJERA BEZ XML ŠIFRE', 0, 10, 45, 45, 'C10.11.11', CURRENT_TIMESTAMP);" &
"INSERT OR REPLACE INTO NormativPraviArtikli (ID, IDNormativ, IDArtikal, Artikal, Kolicina, rbr) VALUES " &
"(1, 1, 1, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 1)," &
"(2, 1, 1, 0, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 2)," &
"(3, 2, 1, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 1)," &
"(4, 2, 2, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 2)," &
"(5, 2, 1, 0, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 3)," &
"(6, 3, 1, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 1)," &
"(7, 3, 3, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 2)," &
"(8, 3, 2, 0, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 3)," &
"(9, 3, 3, 0, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 4)," &
"(10, 4, 2, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 1)," &
"(11, 4, 3, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 2)," &
"(12, 5, 2, 0, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 1)," &
"(13, 5, 3, 1, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 2)," &
"(14, 5, 3, 0, ROUND((ABS(RANDOM()) % 9901 + 100) / 1000.0, 3), 3);"
                        ' The whole multi-statement batch runs in one ExecuteNonQuery call.
                        command.ExecuteNonQuery()

                        ' The same OIB value reappears in the options XML written by
                        ' PopuniTestneOpcije. The business-unit labels VP, MP and AV match the
                        ' rows inserted below.
                        Dim fiskalizacijaOpcije As String = "<root><Opcije OIBTvrtke=""98765432106"" PoslovnaJedinica_Naziv=""VP"" PoslovnaJedinica_Naplatni=""1"" PoslovnaJedinica_NazivVeleprodaja=""VP"" PoslovnaJedinica_NaplatniVeleprodaja=""1"" PoslovnaJedinica_NazivMaloprodaja=""MP"" PoslovnaJedinica_NaplatniMaloprodaja=""1"" PoslovnaJedinica_NazivAvans=""AV"" PoslovnaJedinica_NaplatniAvans=""1"" FiskalizacijaVeleprodaja=""True"" FiskalizacijaMaloprodaja=""True"" FiskalizacijaAvans=""True"" OznakaSlijednosti=""P"" NumeriranjeRacunaZajednickiNiz=""False"" /></root>"

                        ' Business-unit rows refer to a prijava through IDPrijava, so they are
                        ' cleared first. Existing rows are then removed before fixed ID 1 is
                        ' reused.
                        command.CommandText = "DELETE FROM FiskalizacijaPoslovneJedinicePrijave; DELETE FROM FiskalizacijaPrijave;"
                        command.ExecuteNonQuery()

                        command.CommandText = "INSERT INTO FiskalizacijaPrijave (ID, Postavke, DatumPrijave, DatumOdjave, Demo) VALUES (1, @Postavke, @DatumPrijave, NULL, 1)"
                        ' The command is reused, so old parameters are cleared before each
                        ' statement to avoid binding leftover values.
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("@Postavke", fiskalizacijaOpcije)
                        command.Parameters.AddWithValue("@DatumPrijave", New DateTime(2026, 1, 1))
                        command.ExecuteNonQuery()

                        ' Three unit rows share prijava 1 and the same date parameter, one for
                        ' each VrstaPoslovna value 0, 1 and 2.
                        command.CommandText = "INSERT INTO FiskalizacijaPoslovneJedinicePrijave (ID, IDPrijava, VrstaPoslovna, PoslovnaOznaka, DatumPrijave, Demo) VALUES (1, 1, 0, 'VP', @DatumPrijave, 1), (2, 1, 1, 'MP', @DatumPrijave, 1), (3, 1, 2, 'AV', @DatumPrijave, 1)"
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("@DatumPrijave", New DateTime(2026, 1, 1))
                        command.ExecuteNonQuery()
                    End Using

                    ' Commits the reference data, the normative quantities and the fiscalisation
                    ' rows together.
                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Replaces the whole Opcije table in Jezici.sqlite with one options XML stored for two company
    ''' IDs. Like PopuniTestnePodatke, it works inside a single transaction that rolls back and
    ''' rethrows on failure.
    ''' </summary>
    Private Shared Sub PopuniTestneOpcije(optionsPath As String)

        Dim connectionString = $"Data Source={optionsPath.Replace("\", "/")};Version=3;"
        Dim opcije = "<root><Opcije NazivTvrtke=""TEST TVRTKA d.o.o."" Adresa=""Testna ulica"" AdresaKBR=""1"" Sjediste=""Zagreb"" Posta=""10000"" Drzava=""Hrvatska"" OIB=""98765432106"" IBAN=""HR1723600001101234565"" Mail=""test@testcompany.example"" OdgovornaOsoba=""Testna odgovorna osoba"" eRacuniCountryCode=""HR"" eRacuniTaxSchemeId=""VAT"" eRacuniInvoiceOpisPlacanja=""Plaćanje prema testnom eRačunu"" eRacuniCompanyLegalForm=""TEST TVRTKA d.o.o."" eProvider=""MojERacun"" eRacuniUser=""sales@vendor.example"" eRacuniPass=""YOUR_ERACUNI_PASSWORD"" eRacuniApiKey=""YOUR_ERACUNI_API_KEY"" FakturaIspisFiskal=""True"" FakturaNazivPoslovneVeleprodaja=""VP"" FakturaNazivPoslovneMaloprodaja=""MP"" FakturaNazivPoslovnePredujmovi=""AV"" /></root>"

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()

            Using transaction = connection.BeginTransaction()
                Try
                    ' The constructor overload attaches the transaction directly, so the command
                    ' needs no separate Transaction assignment.
                    Using command As New SQLiteCommand("DELETE FROM Opcije", connection, transaction)
                        command.ExecuteNonQuery()

                        command.CommandText = "INSERT INTO Opcije (IDTvrtka, OpcijeString) VALUES (@IDTvrtka, @OpcijeString)"
                        ' Typed parameters are declared once and only their values change inside
                        ' the loop.
                        command.Parameters.Add("@IDTvrtka", DbType.Int32)
                        command.Parameters.Add("@OpcijeString", DbType.String)

                        ' Company IDs 0 and 2 both receive the same options string, giving two
                        ' rows.
                        For Each idTvrtka In {0, 2}
                            command.Parameters("@IDTvrtka").Value = idTvrtka
                            command.Parameters("@OpcijeString").Value = opcije
                            command.ExecuteNonQuery()
                        Next
                    End Using

                    transaction.Commit()
                Catch
                    ' Rolls back both the DELETE and any inserts already done, then rethrows.
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

    End Sub

End Class
