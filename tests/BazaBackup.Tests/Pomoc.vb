Imports System.Data.SQLite
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs BazaBackup.exe, closes its message boxes, and makes the databases the tests use.</summary>
Public Module Pomoc

    Public ReadOnly Mapa As String = AppDomain.CurrentDomain.BaseDirectory
    ' The test process keeps a display connection open, so Xvfb does not reset (and refuse
    ' connections) each time a started program closes.
    Private ReadOnly Zaslon As System.Drawing.Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds

    ''' <summary>A new empty folder under the temp path.</summary>
    Public Function NovaMapa() As String
        Dim d = Path.Combine(Path.GetTempPath(), "bb_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Starts BazaBackup.exe with the "*"-separated arguments (spaces sent as "&lt;SPACE&gt;"), closes
    ''' every message box it shows and waits until it closes. Returns the number of boxes closed.
    ''' </summary>
    Public Function Pokreni(ByVal argumenti As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Mapa, "BazaBackup.exe") & """ """ & argumenti.Replace(" ", "<SPACE>") & """")
        psi.UseShellExecute = False
        Using p = Process.Start(psi)
            Dim poruke As New HashSet(Of String)
            Dim kraj = DateTime.Now.AddSeconds(90)
            Try
                While Not p.WaitForExit(300)
                    If DateTime.Now > kraj Then Throw New TimeoutException("BazaBackup.exe se nije zatvorio: " & argumenti)
                    ZatvoriPoruke(poruke)
                End While
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
            Assert.Equal(0, p.ExitCode)
            Return poruke.Count
        End Using
    End Function

    ''' <summary>
    ''' Presses Enter on each visible box titled "Greška" (the program's error title) and adds its
    ''' window to zatvorene. The tests run one at a time, so every such box is the tested program's.
    ''' </summary>
    Public Sub ZatvoriPoruke(ByVal zatvorene As HashSet(Of String))
        For Each w In Xdotool("search --onlyvisible --name ^Gre.*ka$").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Xdotool("key --window " & w & " Return")
            SyncLock zatvorene
                zatvorene.Add(w)
            End SyncLock
        Next
    End Sub

    Private Function Xdotool(ByVal argumenti As String) As String
        Dim psi As New ProcessStartInfo("xdotool", argumenti)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p = Process.Start(psi)
            Dim izlaz = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return izlaz
        End Using
    End Function

    ''' <summary>
    ''' A database with table Artikli (rows Naziv 1..n), a UNIQUE index, a plain index, a trigger
    ''' and a view.
    ''' </summary>
    Public Sub NapraviBazu(ByVal datoteka As String, ByVal redaka As Integer)
        Izvrsi(datoteka, "CREATE TABLE Artikli (ID INTEGER PRIMARY KEY, Sifra TEXT, Naziv TEXT);" &
               "CREATE UNIQUE INDEX IDX_ARTIKLI_SIFRA ON Artikli (Sifra);" &
               "CREATE INDEX IDX_ARTIKLI_NAZIV ON Artikli (Naziv);" &
               "CREATE TABLE Zapis (Tekst TEXT);" &
               "CREATE TRIGGER TR_ARTIKLI AFTER INSERT ON Artikli BEGIN INSERT INTO Zapis VALUES (NEW.Sifra); END;" &
               "CREATE VIEW V_ARTIKLI AS SELECT Naziv FROM Artikli;" &
               "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < " & redaka & ") " &
               "INSERT INTO Artikli (Sifra, Naziv) SELECT 'S' || i, 'Artikl ' || i FROM n;")
    End Sub

    Public Sub Izvrsi(ByVal datoteka As String, ByVal sql As String)
        Using c As New SQLiteConnection("Data Source=" & datoteka)
            c.Open()
            Using k As New SQLiteCommand(sql, c)
                k.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Vrijednost(ByVal datoteka As String, ByVal sql As String) As Object
        Using c As New SQLiteConnection("Data Source=" & datoteka)
            c.Open()
            Using k As New SQLiteCommand(sql, c)
                Return k.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function BrojArtikala(ByVal datoteka As String) As Long
        Return CLng(Vrijednost(datoteka, "SELECT COUNT(*) FROM Artikli"))
    End Function
End Module
