Imports System.IO.Compression

''' <summary>Runs the built BazaBackup.exe on databases and folders made here.</summary>
Public Class BazaBackupTests

    ''' <summary>The database to a ZIP, then back over a changed database; UpdateBaze runs after it.</summary>
    <Fact>
    Public Sub BazaUZipIObnova()
        ' Each test works in its own temp folder, and the Finally block deletes that folder
        ' recursively even when an assertion fails.
        Dim d = NovaMapa()
        Try
            Dim baza = Path.Combine(d, "1", "Baza.db")
            Directory.CreateDirectory(Path.GetDirectoryName(baza))
            NapraviBazu(baza, 50)
            Dim arhiva = Path.Combine(d, "nova mapa", "Baza kopija.zip")
            ' Pokreni returns the number of error boxes it closed, so 0 means the backup ran
            ' without an error box. The target folder does not exist yet and has a space in its
            ' name; Pokreni sends spaces as <SPACE>, so the backup must both decode the path and
            ' create the folder.
            Assert.Equal(0, Pokreni("1*" & baza & "*" & arhiva & "*1"))
            Using z = ZipFile.OpenRead(arhiva)
                ' The ZIP must hold exactly one entry, named by the database file name alone,
                ' without the folder "1".
                Assert.Equal({"Baza.db"}, z.Entries.Select(Function(e) e.FullName).ToArray())
            End Using

            Izvrsi(baza, "DELETE FROM Artikli")
            ' Emptying Artikli first means the count of 50 can only come from the archive. The
            ' last argument is the test output folder rather than the UpdateBaze.exe path that the
            ' LZMA test passes, so both forms are accepted.
            Assert.Equal(0, Pokreni("0*" & arhiva & "*" & baza & "*1*0*" & Mapa))
            Assert.Equal(50L, BrojArtikala(baza))
            ' NapraviBazu never creates a Verzije table, so finding one shows that UpdateBaze ran
            ' on the restored database.
            Assert.Equal(1L, Vrijednost(baza, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Verzije'"))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>Any other extension is an LZMA-alone file: properties, 8-byte size, LZMA data.</summary>
    <Fact>
    Public Sub BazaULzmaIObnova()
        Dim d = NovaMapa()
        Try
            Dim baza = Path.Combine(d, "Baza.db")
            NapraviBazu(baza, 50)
            Dim arhiva = Path.Combine(d, "Baza.7z")
            Assert.Equal(0, Pokreni("1*" & baza & "*" & arhiva & "*0"))
            ' The first 13 bytes are the LZMA-alone header: properties from byte 0, then the
            ' uncompressed size as a little-endian Int64 in bytes 5 to 12.
            Dim zaglavlje = File.ReadAllBytes(arhiva).Take(13).ToArray()
            Assert.Equal(&H5D, zaglavlje(0))
            Assert.Equal(New FileInfo(baza).Length, BitConverter.ToInt64(zaglavlje, 5))

            ' Truncating the database to zero bytes checks that restoring over an empty file still
            ' yields all 50 rows.
            File.WriteAllText(baza, "")
            Assert.Equal(0, Pokreni("0*" & arhiva & "*" & baza & "*0*0*" & Path.Combine(Mapa, "UpdateBaze.exe")))
            Assert.Equal(50L, BrojArtikala(baza))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>
    ''' A file named .zip that is really a bare GZip stream, with no ZIP structure, is still
    ''' restored: its 20 rows replace the target's 3.
    ''' </summary>
    <Fact>
    Public Sub ObnovaStareGzipKopije()
        Dim d = NovaMapa()
        Try
            Dim izvor = Path.Combine(d, "izvor.db")
            NapraviBazu(izvor, 20)
            Dim arhiva = Path.Combine(d, "stara.zip")
            ' The Using block disposes the GZipStream before the file stream, so the GZip footer
            ' is written before the file closes.
            Using ulaz = File.OpenRead(izvor), izlaz = File.Create(arhiva), gz As New GZipStream(izlaz, CompressionMode.Compress)
                ulaz.CopyTo(gz)
            End Using
            Dim baza = Path.Combine(d, "Baza.db")
            NapraviBazu(baza, 3)
            Assert.Equal(0, Pokreni("0*" & arhiva & "*" & baza & "*0*0*" & Mapa))
            Assert.Equal(20L, BrojArtikala(baza))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>A ZIP whose single entry is another file is refused with a message; the database stays.</summary>
    <Fact>
    Public Sub ZipSDrugomDatotekomSeOdbija()
        Dim d = NovaMapa()
        Try
            Dim drugo = Path.Combine(d, "Drugo.db")
            NapraviBazu(drugo, 20)
            Dim arhiva = Path.Combine(d, "kopija.zip")
            Using z = ZipFile.Open(arhiva, ZipArchiveMode.Create)
                z.CreateEntryFromFile(drugo, "Drugo.db")
            End Using
            Dim baza = Path.Combine(d, "Baza.db")
            NapraviBazu(baza, 3)
            ' Pokreni itself asserts exit code 0, so the refusal shows only as the single error
            ' box it closed.
            Assert.Equal(1, Pokreni("0*" & arhiva & "*" & baza & "*0*0*" & Mapa))
            Assert.Equal(3L, BrojArtikala(baza))
            ' Without a Verzije table, UpdateBaze did not run after the refused restore.
            Assert.Equal(0L, Vrijednost(baza, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Verzije'"))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>The whole data folder to LZMA and back, then UpdateBaze; the replaced folder is kept beside it.</summary>
    <Fact>
    Public Sub DirektorijPodatakaIObnova()
        Dim d = NovaMapa()
        Try
            Dim podaci = Path.Combine(d, "Podaci")
            Directory.CreateDirectory(Path.Combine(podaci, "1"))
            NapraviBazu(Path.Combine(podaci, "Baza.db"), 5)
            NapraviBazu(Path.Combine(podaci, "1", "Baza.db"), 40)
            Izvrsi(Path.Combine(podaci, "FakturiranjeLog.db"), "CREATE TABLE Log (Tekst TEXT)")
            Izvrsi(Path.Combine(podaci, "Jezici.sqlite"), "CREATE TABLE Jezici (ID INTEGER, Naziv TEXT)")
            File.WriteAllText(Path.Combine(podaci, "1", "racun.txt"), "R-1")
            Dim arhiva = Path.Combine(d, "kopija.7z")
            ' Mode 3 archives the whole folder given first, including subfolder "1" and its text
            ' file, to the LZMA archive given second.
            Assert.Equal(0, Pokreni("3*" & podaci & "*" & arhiva & "*" & Mapa))

            ' Deleting the text file and emptying the company database after the backup makes both
            ' checks below depend on the restore.
            File.Delete(Path.Combine(podaci, "1", "racun.txt"))
            Izvrsi(Path.Combine(podaci, "1", "Baza.db"), "DELETE FROM Artikli")
            ' Mode 2 restores the folder archive over the data folder. The Backup_* check below
            ' relies on only the Podaci folder sitting inside d.
            Assert.Equal(0, Pokreni("2*" & arhiva & "*" & podaci & "*0*" & Mapa))
            Assert.Equal("R-1", File.ReadAllText(Path.Combine(podaci, "1", "racun.txt")))
            Assert.Equal(40L, BrojArtikala(Path.Combine(podaci, "1", "Baza.db")))
            Assert.Equal(1L, Vrijednost(Path.Combine(podaci, "1", "Baza.db"), "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Verzije'"))
            ' Single fails unless exactly one Backup_* folder was made next to Podaci. Its company
            ' database has 0 rows because the rows were deleted before the restore.
            Dim stara = Directory.GetDirectories(d, "Backup_*").Single()
            Assert.Equal(0L, BrojArtikala(Path.Combine(stara, "1", "Baza.db")))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>With no arguments and no data folder there is nothing to do: the window closes.</summary>
    <Fact>
    Public Sub BezArgumenataIPodatakaSeZatvara()
        ' The program must exit by itself, well inside the 30 seconds checked here, which is
        ' shorter than Pokreni's 90-second timeout.
        Dim sat = Stopwatch.StartNew()
        Assert.Equal(0, Pokreni(""))
        Assert.True(sat.Elapsed.TotalSeconds < 30)
    End Sub
End Class
