Imports System.Data.SQLite
Imports System.IO
Imports Xunit

Public Class UpdateBazeTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own uniquely named
    ''' temporary folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "UpdateBazeTest_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections can keep the database files open. Clearing the pools first
        ' lets the recursive delete succeed.
        SQLiteConnection.ClearAllPools()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Starts UpdateBaze.exe as BazaBackup does; a MsgBox left open fails the test.</summary>
    Private Shared Sub Pokreni(argumenti As String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateBaze.exe")
        ' Each space in the argument is sent as the literal <SPACE>, so the whole argument reaches
        ' the program as one command-line token. The "Moja firma" folder below depends on this.
        Using p As Process = Process.Start(New ProcessStartInfo(exe, argumenti.Replace(" ", "<SPACE>")) With {.UseShellExecute = False})
            ' The run gets 60 seconds. A process still running after that, for example one held by
            ' a message box, is killed, and the test fails.
            If Not p.WaitForExit(60000) Then
                p.Kill()
                Assert.Fail("UpdateBaze.exe did not end")
            End If
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Private Shared Function Upit(db As String, sql As String) As Object
        ' With FailIfMissing, a query against a database that was never made fails instead of
        ' silently creating an empty file. Izvrsi omits this option, so it can create a file.
        Using con As New SQLiteConnection("Data Source=" & db & ";Version=3;FailIfMissing=True;")
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Sub Izvrsi(db As String, sql As String)
        Using con As New SQLiteConnection("Data Source=" & db & ";Version=3;")
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function Broj(db As String, sql As String) As Long
        ' COUNT and MAX come back from SQLite as 64-bit integers, so CLng converts them without
        ' loss.
        Return CLng(Upit(db, sql))
    End Function

    <Fact>
    Public Sub Update_NaPraznomDirektoriju_KreiraPetBazaSaShemom()
        ' The company folder name contains a space, which exercises the <SPACE> encoding in
        ' Pokreni.
        Dim sub_ As String = Path.Combine(folder, "Moja firma")
        Directory.CreateDirectory(sub_)
        ' Fields are separated by asterisks, and the target folder is the last one.
        Pokreni("UPDATE*0*0*" & sub_)

        Dim baza As String = Path.Combine(sub_, "Baza.db")
        ' Names beginning with sqlite_ are SQLite's internal tables, and indexes with NULL sql are
        ' automatic constraint indexes. So these counts cover only the schema's own objects.
        Assert.Equal(160L, Broj(baza, "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'"))
        Assert.Equal(12L, Broj(baza, "SELECT COUNT(*) FROM sqlite_master WHERE type = 'view'"))
        Assert.True(Broj(baza, "SELECT COUNT(*) FROM sqlite_master WHERE type = 'index' AND sql IS NOT NULL") >= 111)
        Assert.Equal(1L, Broj(baza, "SELECT COUNT(*) FROM Porezi WHERE Naziv = 'PDV 25%'"))
        Assert.Equal(1433L, Broj(baza, "SELECT MAX(Verzija) FROM Verzije"))
        ' The stock log shows a component of a wholesale invoice, a retail invoice and a retail
        ' delivery note under that document's own kind.
        Izvrsi(baza, "INSERT INTO Fakture (ID, Datum, Broj, storno) VALUES (1, '2025-01-02', 1, 0); INSERT INTO FakturaArtikli (ID, IDFaktura, IDArtikal, Kolicina, artikal) VALUES (1, 1, 5, 2, 1); " &
            "INSERT INTO FakturaNormativ (IDFakturaArtikli, IDFaktura, IDArtikal, Kolicina, Artikal, rbr) VALUES (1, 1, 6, 3, 1, 1); " &
            "INSERT INTO FaktureMalo (ID, Datum, Broj, storno) VALUES (1, '2025-01-02', 1, 0); INSERT INTO FakturaArtikliMalo (ID, IDFaktura, IDArtikal, Kolicina, artikal) VALUES (1, 1, 5, 2, 1); " &
            "INSERT INTO FakturaMaloNormativ (IDFakturaArtikli, IDFaktura, IDArtikal, Kolicina, Artikal, rbr) VALUES (1, 1, 6, 3, 1, 1); " &
            "INSERT INTO DostavniceMalo (ID, Datum, Broj, storno) VALUES (1, '2025-01-02', 1, 0); INSERT INTO DostavnicaMaloArtikli (ID, IDDostavnica, IDArtikal, Kolicina, artikal) VALUES (1, 1, 5, 2, 1); " &
            "INSERT INTO DostavnicaMaloNormativ (IDDostavnicaArtikli, IDDostavnica, IDArtikal, Kolicina, Artikal, rbr) VALUES (1, 1, 6, 3, 1, 1)")
        ' The inner ORDER BY fixes the order in which group_concat joins the three kinds.
        Assert.Equal("1,2,4", Upit(baza, "SELECT group_concat(VrstaDokumenta) FROM (SELECT VrstaDokumenta FROM ArtikalDnevnikNovi WHERE IDArtikal = 6 ORDER BY 1)"))

        Dim jezici As String = Path.Combine(sub_, "Jezici.sqlite")
        ' The new Jezici.sqlite is seeded with languages, words and number spellings for amounts.
        Assert.Equal(17L, Broj(jezici, "SELECT GID FROM Jezici WHERE Naziv = 'Hrvatski'"))
        Assert.Equal("and", Upit(jezici, "SELECT Veznik FROM Jezici WHERE GID = 22"))
        Assert.Equal("RAČUN br. ", Upit(jezici, "SELECT Vrijednost FROM Rijeci WHERE Sta = 'BrojRacuna' AND IDJezik = 1"))
        Assert.Equal("dvije", Upit(jezici, "SELECT Tisuca FROM IznosiBroj WHERE Broj = 2 AND IDJezik = 1"))
        Assert.Equal("thousand", Upit(jezici, "SELECT Tisuca FROM IznosiGrupe WHERE IDJezik = 4"))
        ' These configuration tables are created empty.
        For Each tablica In {"Opcije", "OpcijeLokalno", "OpcijeOperater", "GDPR", "Sucelje", "PredlozakFaktura"}
            Assert.Equal(0L, Broj(jezici, "SELECT COUNT(*) FROM " & tablica))
        Next
        For Each datoteka In {"FakturiranjeLog.db", "Auti.db", "Poste.sqlite"}
            ' The file name is passed as the failure message, so a failing assert shows which
            ' database lacks tables.
            Assert.True(Broj(Path.Combine(sub_, datoteka), "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table'") > 0, datoteka)
        Next
    End Sub

    <Fact>
    Public Sub Update_StaraBaza_DodajeTabliceStupceIVerzijuBezDupliciranja()
        ' The constructor alone runs the install into folder, in process, without starting
        ' UpdateBaze.exe.
        Dim installer As New DatabaseSchemaInstaller(0, folder)
        Dim baza As String = Path.Combine(folder, "Baza.db")
        ' The object count of a fresh install. After the damaged database is repaired, the count
        ' must match exactly, so nothing is missing or duplicated.
        Dim objekti As Long = Broj(baza, "SELECT COUNT(*) FROM sqlite_master")
        ' An older database: one table, one column, one view and the last version missing, an
        ' advance with a negative base, one with only a negative base, and a one-time script
        ' beside it.
        Izvrsi(baza, "DROP TABLE SidreneCijene; ALTER TABLE Partneri DROP COLUMN IsCompany; " &
            "INSERT INTO EPlatiPayments (VrstaDokument, IDDokument, IDZiro, merERPPaymentId, DEBTAccount, CREDAccount, CREDName, transactionStatus, merPaymentId, merChangeTime, paymentAmount, paymentCurrency) VALUES (0, 0, 0, '', '', '', '', '', '', '2024-01-01', 1, 'EUR'); " &
            "ALTER TABLE EPlatiPayments DROP COLUMN Datum; ALTER TABLE EPlatiPayments DROP COLUMN IsBulk; " &
            "DROP VIEW UslugaDnevnik; CREATE VIEW UslugaDnevnik AS SELECT 1; UPDATE Verzije SET Verzija = 1400; " &
            "INSERT INTO Partneri (ID, Naziv) VALUES (7, 'Stari partner'); " &
            "INSERT INTO AvansRacun (ID, IDPonuda, Datum, Broj, Ukupno, Porez, Sveukupno, IDNacPlac) VALUES (1, 0, '2024-01-01', 1, 100, 25, 125, 0); " &
            "INSERT INTO AvansRacunPorezi (IDAvans, IDPorez, Stopa, Osnovica, Iznos) VALUES (1, 1, 25, 60, 15), (1, 1, 25, 30, 7.5), (1, 1, 25, -5, 0); " &
            "INSERT INTO AvansRacun (ID, IDPonuda, Datum, Broj, Ukupno, Porez, Sveukupno, IDNacPlac) VALUES (2, 0, '2024-01-01', 2, 50, 0, 50, 0); " &
            "INSERT INTO AvansRacunPorezi (IDAvans, IDPorez, Stopa, Osnovica, Iznos) VALUES (2, 1, 0, -5, 0)")
        ' Promijene.txt holds one-off SQL that the next update runs and then deletes.
        File.WriteAllText(Path.Combine(folder, "Promijene.txt"), "UPDATE Partneri SET Naziv = 'Promijenjen' WHERE ID = 7")

        ' The second run repairs the database made old by the statements above.
        installer = New DatabaseSchemaInstaller(0, folder)

        Assert.Equal(objekti, Broj(baza, "SELECT COUNT(*) FROM sqlite_master"))
        Assert.Equal(0L, Broj(baza, "SELECT COUNT(*) FROM SidreneCijene"))
        Assert.Equal(1L, Broj(baza, "SELECT COUNT(*) FROM pragma_table_info('Partneri') WHERE name = 'IsCompany'"))
        ' The EPlatiPayments row from before Datum and IsBulk were re-added ends up with a Datum
        ' filled in and IsBulk equal to 0.
        Assert.Equal(0L, Broj(baza, "SELECT COUNT(*) FROM EPlatiPayments WHERE Datum IS NULL OR IsBulk <> 0"))
        Assert.NotEqual(CObj("SELECT 1"), Upit(baza, "SELECT substr(sql, -8) FROM sqlite_master WHERE name = 'UslugaDnevnik'"))
        Assert.Equal("Promijenjen", Upit(baza, "SELECT Naziv FROM Partneri WHERE ID = 7"))
        Assert.False(File.Exists(Path.Combine(folder, "Promijene.txt")))
        ' The negative-base row of advance 1 gets base 10. That equals its Ukupno of 100 minus the
        ' other two bases, 60 and 30.
        Assert.Equal(10L, Broj(baza, "SELECT Osnovica FROM AvansRacunPorezi WHERE Stopa = 25 AND Iznos = 0"))
        ' Advance 2 has only the negative-base row, so that row takes the whole Ukupno of 50.
        Assert.Equal(50L, Broj(baza, "SELECT Osnovica FROM AvansRacunPorezi WHERE IDAvans = 2"))
        ' The old version row, 1400, is kept, and 1433 is added beside it rather than replacing
        ' it.
        Assert.Equal("1400,1433", Upit(baza, "SELECT group_concat(Verzija) FROM (SELECT Verzija FROM Verzije ORDER BY Verzija)"))
        ' Mjere seed rows are not inserted again by a repeat run, as the third run confirms.
        Assert.Equal(2L, Broj(baza, "SELECT COUNT(*) FROM Mjere"))

        ' A third run finds nothing to change.
        installer = New DatabaseSchemaInstaller(0, folder)
        Assert.Equal(2L, Broj(baza, "SELECT COUNT(*) FROM Verzije"))
        Assert.Equal(2L, Broj(baza, "SELECT COUNT(*) FROM Mjere"))
    End Sub

    <Fact>
    Public Sub Restore_AzuriraKorijenIFirmu()
        ' A numerically named subfolder is a company folder. Logo is a non-numeric subfolder and
        ' must be left alone.
        Dim firma As String = Path.Combine(folder, "3")
        Directory.CreateDirectory(firma)
        Directory.CreateDirectory(Path.Combine(folder, "Logo"))
        Dim installer As New DatabaseSchemaInstaller(0, folder)
        ' The company database starts as a copy of the root one. Both are then damaged the same
        ' way.
        File.Copy(Path.Combine(folder, "Baza.db"), Path.Combine(firma, "Baza.db"))
        For Each baza In {Path.Combine(folder, "Baza.db"), Path.Combine(firma, "Baza.db")}
            Izvrsi(baza, "DROP TABLE Vozila; UPDATE Verzije SET Verzija = 1400")
        Next

        ' RESTORE updates the root database and every company subfolder database found under the
        ' folder.
        Pokreni("RESTORE*" & folder)

        For Each baza In {Path.Combine(folder, "Baza.db"), Path.Combine(firma, "Baza.db")}
            Assert.Equal(0L, Broj(baza, "SELECT COUNT(*) FROM Vozila"))
            Assert.Equal(1433L, Broj(baza, "SELECT MAX(Verzija) FROM Verzije"))
        Next
        ' No database is created in the Logo folder.
        Assert.False(File.Exists(Path.Combine(folder, "Logo", "Baza.db")))
    End Sub

    <Fact>
    Public Sub Update_PostojeciJezici_DobivaNoveStupceITablice()
        Dim jezici As String = Path.Combine(folder, "Jezici.sqlite")
        ' Izvrsi creates the missing file. The schema is an older Jezici with no GID or Veznik
        ' columns and no other tables.
        Izvrsi(jezici, "CREATE TABLE Jezici (ID INTEGER PRIMARY KEY AUTOINCREMENT, Naziv TEXT NOT NULL); " &
            "CREATE TABLE Rijeci (IDJezik INTEGER NOT NULL, Sta TEXT NOT NULL, Vrijednost TEXT NOT NULL); " &
            "CREATE TABLE Opcije (IDTvrtka INTEGER PRIMARY KEY UNIQUE NOT NULL, OpcijeString TEXT NOT NULL); " &
            "INSERT INTO Jezici (Naziv) VALUES ('Hrvatski'), ('Deutsch'); " &
            "INSERT INTO Rijeci VALUES (1, 'BrojRacuna', 'Račun broj '); INSERT INTO Opcije VALUES (0, '<root/>')")

        ' Updating an existing Jezici.sqlite must extend it while keeping its rows.
        Dim installer As New DatabaseSchemaInstaller(0, folder)

        ' Existing languages get GID and Veznik: Hrvatski gets 17 and "i", and Deutsch gets -1 and
        ' "and". Rows are ordered by ID.
        Assert.Equal("17,i;-1,and", Upit(jezici, "SELECT group_concat(GID || ',' || Veznik, ';') FROM (SELECT * FROM Jezici ORDER BY ID)"))
        ' The existing word keeps its text. It is not overwritten by the fresh-install "RAČUN br.
        ' ".
        Assert.Equal("Račun broj ", Upit(jezici, "SELECT group_concat(Vrijednost) FROM Rijeci WHERE Sta = 'BrojRacuna'"))
        ' A missing word is added once for each of the two existing languages.
        Assert.Equal(2L, Broj(jezici, "SELECT COUNT(*) FROM Rijeci WHERE Sta = 'DatumIsporuke'"))
        ' The old Opcije row's OpcijeString is carried into OpcijeLokalno.
        Assert.Equal("<root/>", Upit(jezici, "SELECT Opcije FROM OpcijeLokalno"))
        ' The company 0 options also get an OpcijeOperater row, with operator -1.
        Assert.Equal(-1L, Broj(jezici, "SELECT IDOperater FROM OpcijeOperater WHERE IDTvrtka = 0"))
        Assert.Equal(72L, Broj(jezici, "SELECT COUNT(*) FROM IznosiBroj"))
        Assert.Equal(0L, Broj(jezici, "SELECT COUNT(*) FROM GDPR"))
    End Sub

    <Fact>
    Public Sub KreirajTestnuBazu_VracaBazuSTestnimPodacima()
        ' The test database sits in its own folder, which the Finally block deletes after clearing
        ' the pools.
        Dim baza As String = DatabaseSchemaInstaller.KreirajTestnuBazu()
        Try
            Assert.Equal("Baza.db", Path.GetFileName(baza))
            Assert.Equal(6L, Broj(baza, "SELECT COUNT(*) FROM Partneri"))
            Assert.Equal(14L, Broj(baza, "SELECT COUNT(*) FROM NormativPraviArtikli"))
            Assert.Equal(3L, Broj(baza, "SELECT COUNT(*) FROM FiskalizacijaPoslovneJedinicePrijave WHERE IDPrijava = 1"))
            Assert.Equal(1433L, Broj(baza, "SELECT MAX(Verzija) FROM Verzije"))
            ' Exactly two option strings contain this digit string.
            Assert.Equal(2L, Broj(Path.Combine(Path.GetDirectoryName(baza), "Jezici.sqlite"), "SELECT COUNT(*) FROM Opcije WHERE OpcijeString LIKE '%98765432106%'"))
        Finally
            SQLiteConnection.ClearAllPools()
            Directory.Delete(Path.GetDirectoryName(baza), True)
        End Try
    End Sub

End Class
