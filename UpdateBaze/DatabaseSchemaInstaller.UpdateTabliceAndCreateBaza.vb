Imports System.Data.SQLite
Imports System.IO

Partial Public Class DatabaseSchemaInstaller

    ''' <summary>
    ''' Creates the data folder under the common application data directory, and the company
    ''' subfolder ID_Firme when it is not 0, so SQLite can create its files there.
    ''' </summary>
    Private Sub NapraviPodDirektorije(ID_Firme As Integer)
        Dim sPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Contoso Software", "Fakturiranje")
        Directory.CreateDirectory(sPath)
        If ID_Firme <> 0 Then Directory.CreateDirectory(Path.Combine(sPath, ID_Firme.ToString()))
    End Sub

    ''' <summary>
    ''' Brings an existing Baza.db to the schema CreateDatabase builds. That schema is built in an
    ''' empty in-memory database and compared: missing tables (with their seed rows), columns,
    ''' indexes, triggers and views are added, changed views are rebuilt, and a newer version goes
    ''' into Verzije. Returns an empty string, or the error text.
    ''' </summary>
    Private Function UpdateTablice(dtName As DataTable, dbkomanda As SQLiteCommand, dbSQL As SQLiteDataReader, sPath As String) As String
        Try
            Using dbShema As New SQLiteConnection("Data Source=:memory:;Version=3;")
                dbShema.Open()
                Dim shemaKomanda As New SQLiteCommand(dbShema)
                Dim ErrSave As String = CreateDatabase(shemaKomanda)
                If ErrSave.Length > 0 Then Return ErrSave

                Dim shema As DataTable = Ucitaj(dbShema, "SELECT type, name, sql FROM sqlite_master WHERE sql IS NOT NULL AND name NOT LIKE 'sqlite_%' ORDER BY CASE type WHEN 'table' THEN 0 WHEN 'view' THEN 2 ELSE 1 END, rowid")

                ' Objects of the existing database: name -> sql.
                Dim postojeci As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                dbkomanda.CommandText = "SELECT name, IFNULL(sql, '') FROM sqlite_master"
                Using reader As SQLiteDataReader = dbkomanda.ExecuteReader()
                    While reader.Read()
                        postojeci(reader.GetString(0)) = reader.GetString(1)
                    End While
                End Using

                For Each red As DataRow In shema.Rows
                    Dim naziv As String = red("name").ToString()
                    Dim sql As String = red("sql").ToString()
                    If red("type").ToString() = "table" Then
                        If dtName.Select("naziv = '" & naziv & "'").Length = 0 Then
                            dbkomanda.CommandText = sql
                            dbkomanda.ExecuteNonQuery()
                            KopirajRedove(Ucitaj(dbShema, "SELECT * FROM " & naziv), dbkomanda, naziv)
                        Else
                            For Each stupac As DataRow In Ucitaj(dbShema, "PRAGMA table_info(" & naziv & ")").Rows
                                Dim definicija As String = stupac("type").ToString()
                                Dim zadano As String = stupac("dflt_value").ToString()
                                ' ALTER TABLE takes only a constant default, so an expression
                                ' default is written into the existing rows instead.
                                Dim izraz As Boolean = zadano.Contains("(") OrElse zadano.StartsWith("CURRENT_", StringComparison.OrdinalIgnoreCase)
                                If zadano.Length > 0 AndAlso Not izraz Then
                                    definicija &= " DEFAULT " & zadano
                                    If CInt(stupac("notnull")) = 1 Then definicija &= " NOT NULL"
                                End If
                                DodajSidreniStupacAkoNedostaje(dbkomanda, naziv, stupac("name").ToString(), definicija)
                                If izraz AndAlso dbkomanda.CommandText.StartsWith("ALTER") Then
                                    dbkomanda.CommandText = "UPDATE " & naziv & " SET " & stupac("name").ToString() & " = " & zadano
                                    dbkomanda.ExecuteNonQuery()
                                End If
                            Next
                        End If
                    ElseIf Not postojeci.ContainsKey(naziv) Then
                        dbkomanda.CommandText = sql
                        dbkomanda.ExecuteNonQuery()
                    ElseIf red("type").ToString() = "view" AndAlso postojeci(naziv) <> sql Then
                        dbkomanda.CommandText = "DROP VIEW " & naziv
                        dbkomanda.ExecuteNonQuery()
                        dbkomanda.CommandText = sql
                        dbkomanda.ExecuteNonQuery()
                    End If
                Next

                ProvijeraAvansi(dbkomanda)
                dbkomanda.Parameters.Clear()

                ' The version of the schema is recorded as CreateDatabase does, once.
                shemaKomanda.CommandText = "SELECT MAX(Verzija) FROM Verzije"
                Dim verzija As Integer = CInt(shemaKomanda.ExecuteScalar())
                dbkomanda.CommandText = "SELECT IFNULL(MAX(Verzija), 0) FROM Verzije"
                If CInt(dbkomanda.ExecuteScalar()) < verzija Then
                    dbkomanda.CommandText = "INSERT INTO Verzije (Verzija, Datum) VALUES (@Verzija, DATETIME())"
                    dbkomanda.Parameters.AddWithValue("@Verzija", verzija)
                    dbkomanda.ExecuteNonQuery()
                    dbkomanda.Parameters.Clear()
                End If

                Promijene(sPath, dbkomanda)
            End Using
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Copies the seed rows of a newly created table from the in-memory schema database.
    ''' </summary>
    Private Shared Sub KopirajRedove(redovi As DataTable, cilj As SQLiteCommand, tablica As String)
        If redovi.Rows.Count = 0 Then Return
        Dim stupci = redovi.Columns.Cast(Of DataColumn)()
        cilj.CommandText = "INSERT INTO " & tablica & " (" & String.Join(", ", stupci.Select(Function(c) c.ColumnName)) &
            ") VALUES (" & String.Join(", ", stupci.Select(Function(c) "@p" & c.Ordinal)) & ")"
        For Each red As DataRow In redovi.Rows
            cilj.Parameters.Clear()
            For Each c In stupci
                cilj.Parameters.AddWithValue("@p" & c.Ordinal, red(c))
            Next
            cilj.ExecuteNonQuery()
        Next
        cilj.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Builds a new Jezici.sqlite: the language and word tables and the languages, then
    ''' UpdateTabliceJezici adds the options, template and number tables and seeds the words.
    ''' </summary>
    Private Function CreateBazaJezici(dbKomanda As SQLiteCommand) As String
        Try
            dbKomanda.CommandText = "CREATE TABLE Jezici (ID INTEGER PRIMARY KEY AUTOINCREMENT, Naziv TEXT NOT NULL, GID INTEGER DEFAULT -1, Veznik TEXT NOT NULL DEFAULT '')"
            dbKomanda.ExecuteNonQuery()
            For Each tablica In {"Rijeci", "OstaleRijeci", "Zaokruzenja", "Kalkulacije", "Operateri", "Valute", "Cjenici", "Partneri", "MjestaIsporuke"}
                dbKomanda.CommandText = "CREATE TABLE " & tablica & " (IDJezik INTEGER NOT NULL, Sta TEXT NOT NULL, Vrijednost TEXT NOT NULL)"
                dbKomanda.ExecuteNonQuery()
            Next
            dbKomanda.CommandText = "INSERT INTO Jezici (Naziv, GID, Veznik) VALUES ('Hrvatski', 17, 'i'), ('Srpski', 68, 'i'), ('Slovenski', 72, 'i'), ('Engleski', 22, 'and')"
            dbKomanda.ExecuteNonQuery()

            Return UpdateTabliceJezici(Ucitaj(dbKomanda.Connection, "SELECT name, sql FROM sqlite_master WHERE type = 'table'").Select(), dbKomanda)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The log database; only the file has to exist.
    ''' </summary>
    Private Function CreateBazaFakturiranjeLog(dbKomanda As SQLiteCommand) As String
        Return IzvrsiNaredbu(dbKomanda, "CREATE TABLE IF NOT EXISTS Log (ID INTEGER PRIMARY KEY AUTOINCREMENT, Datum DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, Opis TEXT NOT NULL)")
    End Function

    ''' <summary>
    ''' The vehicles database, created empty.
    ''' </summary>
    Private Function CreateBazaAuti(dbKomanda As SQLiteCommand) As String
        Return IzvrsiNaredbu(dbKomanda, "CREATE TABLE IF NOT EXISTS Auti (ID INTEGER PRIMARY KEY AUTOINCREMENT, Naziv TEXT NOT NULL)")
    End Function

    ''' <summary>
    ''' The postal codes database, created empty. It runs on every start, so it changes nothing
    ''' that is already there.
    ''' </summary>
    Private Function CreateBazaPoste(dbKomanda As SQLiteCommand) As String
        Return IzvrsiNaredbu(dbKomanda, "CREATE TABLE IF NOT EXISTS Poste (ID INTEGER PRIMARY KEY AUTOINCREMENT, Posta TEXT NOT NULL, Mjesto TEXT NOT NULL)")
    End Function

    Private Shared Function Ucitaj(veza As SQLiteConnection, sql As String) As DataTable
        Ucitaj = New DataTable()
        Using adapter As New SQLiteDataAdapter(sql, veza)
            adapter.Fill(Ucitaj)
        End Using
    End Function

    Private Shared Function IzvrsiNaredbu(dbKomanda As SQLiteCommand, sql As String) As String
        Try
            dbKomanda.CommandText = sql
            dbKomanda.ExecuteNonQuery()
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
