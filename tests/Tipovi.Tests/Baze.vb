Imports System.Data.SQLite
Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test gets its own folder with Jezici.sqlite and Baza.db made by UpdateBaze, and an
''' OpcijeLokalno built on it (it sets the global bOpcijeLokalno).
''' </summary>
Public MustInherit Class SBazom
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh, uniquely named
    ''' folder.
    ''' </summary>
    Protected ReadOnly Mapa As String = Path.Combine(Path.GetTempPath(), "TipoviTest_" & Guid.NewGuid().ToString("N"))
    Protected Lokalno As OpcijeLokalno

    Protected Sub New()
        Directory.CreateDirectory(Mapa)
        ' The constructor is called for its effect: it creates Jezici.sqlite and Baza.db in Mapa
        ' before OpcijeLokalno reads them.
        Dim baze As New UpdateBaze.DatabaseSchemaInstaller(0, Mapa)
        Lokalno = New OpcijeLokalno(Mapa, False, Mapa)
    End Sub

    Private Shared Sub Obrisi(mapa As String)
        ' Pooled connections and unfinalized SQLite objects can keep the files open. Releasing
        ' them first lets the delete succeed. An IOException is swallowed, so a stuck folder does
        ' not fail the test.
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Try
            Directory.Delete(mapa, True)
        Catch ex As IOException
        End Try
    End Sub

    Protected Function Upit(datoteka As String, sql As String, ParamArray parametri() As Object) As Object
        Using con As New SQLiteConnection("Data Source=" & Path.Combine(Mapa, datoteka) & ";Version=3;")
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                For i = 0 To parametri.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, parametri(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Obrisi(Mapa)
    End Sub
End Class
