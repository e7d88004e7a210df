Imports System.Data.SQLite
Imports System.Threading

''' <summary>Runs BazaBackup.exe, closes its message boxes, and makes the databases the tests use.</summary>
Public Module Pomoc

    Public ReadOnly Mapa As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>A new empty folder under the temp path.</summary>
    Public Function NovaMapa() As String
        Dim d = Path.Combine(Path.GetTempPath(), "bb_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Starts BazaBackup.exe with the "*"-separated arguments (spaces sent as "&lt;SPACE&gt;"), clicks
    ''' OK on every message box it shows and waits until it closes. Returns the number of boxes closed.
    ''' </summary>
    Public Function Pokreni(ByVal argumenti As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Mapa, "BazaBackup.exe") & """ """ & argumenti.Replace(" ", "<SPACE>") & """")
        psi.UseShellExecute = False
        Using p = Process.Start(psi)
            Dim poruke = 0
            Dim kraj = DateTime.Now.AddSeconds(90)
            Try
                While Not p.WaitForExit(300)
                    If DateTime.Now > kraj Then Throw New TimeoutException("BazaBackup.exe se nije zatvorio: " & argumenti)
                    poruke += ZatvoriPoruke(p.Id)
                End While
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
            Return poruke
        End Using
    End Function

    ''' <summary>Clicks OK on the visible message boxes of process pid; returns how many.</summary>
    Public Function ZatvoriPoruke(ByVal pid As Integer) As Integer
        Dim prozori = Xdotool("search --all --onlyvisible --pid " & pid & " --name ^OK$").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        For Each w In prozori
            Xdotool("mousemove --window " & w & " 5 5 click 1")
            Thread.Sleep(300)
        Next
        Return prozori.Length
    End Function

    Private Function Xdotool(ByVal argumenti As String) As String
        Dim psi As New ProcessStartInfo("xdotool", argumenti)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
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
