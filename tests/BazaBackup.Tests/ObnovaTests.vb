Imports System.Data.SQLite
Imports System.Reflection
Imports System.Threading

''' <summary>
''' The database restore over a database that the running program holds open. Mono checks file
''' sharing only within one process, so the restore worker of the built program runs here, beside
''' the lock.
''' </summary>
Public Class ObnovaTests

    Private Shared Function Obnovi(ByVal arhiva As String, ByVal baza As String, ByRef poruke As Integer) As Boolean
        Dim forma As New BazaBackup.FormaBackup()
        Dim tip = GetType(BazaBackup.FormaBackup)
        Dim zastavice = BindingFlags.NonPublic Or BindingFlags.Instance
        tip.GetField("strFileIN", zastavice).SetValue(forma, arhiva)
        tip.GetField("strFileOUT", zastavice).SetValue(forma, baza)
        tip.GetField("IDFirme", zastavice).SetValue(forma, 1)
        tip.GetField("strUpdateBazePath", zastavice).SetValue(forma, Mapa)
        Dim gotovo As New ManualResetEvent(False)
        Dim zatvorene As New HashSet(Of String)
        Dim zatvarac As New Thread(Sub()
                                       While Not gotovo.WaitOne(300)
                                           ZatvoriPoruke(zatvorene)
                                       End While
                                   End Sub)
        zatvarac.Start()
        Try
            Using New FileStream(baza, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                tip.GetMethod("BackgroundWorkerRestore_DoWork", zastavice).Invoke(forma, {Nothing, Nothing})
            End Using
        Finally
            gotovo.Set()
            zatvarac.Join()
            poruke = zatvorene.Count
        End Try
        Dim uspjeh = CBool(tip.GetField("daljeBackround", zastavice).GetValue(forma))
        forma.Dispose()
        Return uspjeh
    End Function

    ''' <summary>The tables are rebuilt from the copy, with its indexes, triggers and views.</summary>
    <Fact>
    Public Sub ZakljucanaBazaSeGradiIzKopijeSIndeksima()
        Dim d = NovaMapa()
        Try
            Dim baza = Path.Combine(d, "Baza.db")
            NapraviBazu(baza, 30)
            Dim kopija = Path.Combine(d, "kopija.db")
            NapraviBazu(kopija, 40)
            Dim arhiva = Path.Combine(d, "kopija.7z")
            BazaBackup.LZMA.Kompresor.CompressFileLZMA(kopija, arhiva)
            Dim poruke As Integer
            Assert.True(Obnovi(arhiva, baza, poruke))
            Assert.Equal(0, poruke)
            Assert.Equal(40L, BrojArtikala(baza))
            Assert.Equal(2L, Vrijednost(baza, "SELECT COUNT(*) FROM sqlite_master WHERE name IN ('IDX_ARTIKLI_SIFRA', 'IDX_ARTIKLI_NAZIV')"))
            Assert.Equal(40L, Vrijednost(baza, "SELECT COUNT(*) FROM V_ARTIKLI"))
            Assert.Throws(Of SQLiteException)(Sub() Izvrsi(baza, "INSERT INTO Artikli (Sifra) VALUES ('S1')"))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>A copy that cannot be rebuilt ends the restore as failed.</summary>
    <Fact>
    Public Sub NeuspjelaGradnjaNijeUspjeh()
        Dim d = NovaMapa()
        Try
            Dim baza = Path.Combine(d, "Baza.db")
            NapraviBazu(baza, 30)
            Dim kopija = Path.Combine(d, "kopija.txt")
            File.WriteAllText(kopija, New String("x"c, 5000))
            Dim arhiva = Path.Combine(d, "kopija.7z")
            BazaBackup.LZMA.Kompresor.CompressFileLZMA(kopija, arhiva)
            Dim poruke As Integer
            Assert.False(Obnovi(arhiva, baza, poruke))
            Assert.Equal(1, poruke)
            ' UpdateBaze did not run. (Mono empties a file whose open it refuses for sharing.)
            Assert.Equal(0L, Vrijednost(baza, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Verzije'"))
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub
End Class
