' Brings several SQLite database files in one data folder up to their expected schema while the
' object is being constructed. The constructor chooses the folder and then opens Baza.db,
' Jezici.sqlite, FakturiranjeLog.db, Auti.db and Poste.sqlite in that order. For most of them it
' first reads the table list from SQLITE_MASTER, then runs one creation or update routine inside a
' single transaction. The transaction is committed only when that routine returns an empty error
' string. Any error is shown in a message box and ends the constructor, so the databases later in
' the order are not touched. The shared helpers add a missing column, recompute negative advance
' tax bases and run a one-time SQL script file.
Imports System.Data
Imports System.Data.SQLite
Imports System.IO


Partial Public Class DatabaseSchemaInstaller

    Private Shared Sub DodajSidreniStupacAkoNedostaje(komanda As SQLiteCommand, tablica As String, stupac As String, definicija As String)
        komanda.CommandText = "PRAGMA table_info(" & tablica & ")"
        Dim postojiStupac As Boolean = False
        Using reader As SQLiteDataReader = komanda.ExecuteReader()
            While reader.Read()
                ' The loop keeps reading to the end of the result set instead of stopping at the
                ' first match.
                If String.Equals(reader("name").ToString(), stupac, StringComparison.OrdinalIgnoreCase) Then
                    postojiStupac = True
                End If
            End While
        End Using
        If Not postojiStupac Then
            komanda.CommandText = "ALTER TABLE " & tablica & " ADD COLUMN " & stupac & " " & definicija
            komanda.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' ID_Firme only matters when no path is given: 0 means Baza.db sits directly in the folder,
    ''' and any other value puts it in a numbered subfolder. For example, ID_Firme = 7 gives
    ''' ".../Fakturiranje/7/Baza.db". The other databases always use sPath itself, without the
    ''' number.
    ''' </summary>
    Public Sub New(ID_Firme As Integer, Optional _DirectoryPath As String = "")
        Dim sPath As String = String.Empty
        ' ----------------------------------------------------------------------------------------- 
        Call NapraviPodDirektorije(0) ' OVO MORA OSTATI
        ' ----------------------------------------------------------------------------------------- 
        Dim DBWork As String = String.Empty 'connection string
        Dim ErrSave As String = String.Empty

        ' OVO JE DODANO ZBOG PROMJENE DIREKTORIJA
        If _DirectoryPath IsNot Nothing AndAlso _DirectoryPath.Length > 0 Then
            ' A value with an extension is taken as a file path, and its folder is used. For
            ' example, "C:\Data\Baza.db" gives "C:\Data".
            If Path.HasExtension(_DirectoryPath) Then
                sPath = Path.GetDirectoryName(_DirectoryPath)
            Else
                sPath = _DirectoryPath
            End If
            DBWork = "Data Source=" & sPath & "\Baza.db;Version=3;New=True;Compress=True;"
            ' Every backslash in the connection string is turned into a forward slash.
            DBWork = DBWork.Replace("\", "/")
        Else
            ' -----------------------------------------------------------------------------------------
            If ID_Firme = 0 Then imaDodatak = False Else imaDodatak = True
            ' -----------------------------------------------------------------------------------------
            sPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Contoso Software", "Fakturiranje")
            ' imaDodatak is assigned only in this branch. When a path is passed in, the field
            ' keeps whatever value it already had.
            If imaDodatak = True Then
                DBWork = "Data Source=" & sPath & "\" & ID_Firme.ToString() & "\Baza.db;Version=3;New=True;Compress=True;"
                DBWork = DBWork.Replace("\", "/")
            Else
                DBWork = "Data Source=" & sPath & "\Baza.db;Version=3;New=True;Compress=True;"
                DBWork = DBWork.Replace("\", "/")
            End If
        End If

        ' Its three columns match the name, sql and type columns of the SQLITE_MASTER query, and
        ' it is reused for every database below.
        Dim dtName As New DataTable()
        Dim dbSQL As SQLiteDataReader
        Dim dbTransaction As SQLiteTransaction = Nothing

        dtName.Columns.Add("naziv", GetType(String))
        dtName.Columns.Add("sql", GetType(String))
        dtName.Columns.Add("type", GetType(String))

        If DBWork.Length > 0 Then
            ' ovo je updejt tablica baze
            Using dbvezaTable As New SQLiteConnection(DBWork)
                Try
                    Dim dbkomanda As SQLiteCommand
                    dtName.Rows.Clear()
                    dbvezaTable.Open()
                    ' Only tables are read. With no tables the database is treated as new and goes
                    ' to CreateDatabase; otherwise it goes to UpdateTablice.
                    dbkomanda = New SQLiteCommand("SELECT name, sql, type FROM SQLITE_MASTER where type='table'", dbvezaTable)
                    dbSQL = dbkomanda.ExecuteReader
                    While dbSQL.Read
                        dtName.Rows.Add(New Object() {dbSQL.Item(0), dbSQL.Item(1), dbSQL.Item(2)})
                    End While
                    dbSQL.Close()

                    ' pskaj da li postoji barem 1 tablica
                    If dtName.Select("type = 'table'", "naziv").Length > 0 Then
                        ' The transaction starts only after the reader is closed, so that the same
                        ' command can be reused inside it.
                        dbTransaction = dbvezaTable.BeginTransaction
                        ' Gets the table list, the shared command, the reader variable and the
                        ' folder. An empty return value means success.
                        ErrSave = UpdateTablice(dtName, dbkomanda, dbSQL, sPath)
                        If ErrSave.Length = 0 Then
                            dbTransaction.Commit()
                        Else
                            dbTransaction.Rollback()
                        End If
                    Else
                        dbkomanda.CommandText = "PRAGMA foreign_keys = 'off'"
                        dbkomanda.ExecuteNonQuery()

                        dbTransaction = dbvezaTable.BeginTransaction
                        ErrSave = CreateDatabase(dbkomanda)
                        If ErrSave.Length = 0 Then dbTransaction.Commit() Else dbTransaction.Rollback()

                        dbkomanda.CommandText = "PRAGMA foreign_keys = 'on'"
                        dbkomanda.ExecuteNonQuery()
                    End If

                    ' VACUUM cannot run inside a transaction, so it comes after the commit or
                    ' rollback. It runs on both paths, even after a rollback.
                    dbkomanda.CommandText = "VACUUM"
                    dbkomanda.ExecuteNonQuery()
                Catch ex As Exception
                    ' A transaction already committed or rolled back has no connection left to roll back.
                    If dbTransaction IsNot Nothing AndAlso dbTransaction.Connection IsNot Nothing Then
                        dbTransaction.Rollback()
                    End If
                    ' The connection string is added to the message so the failing file can be
                    ' seen.
                    ErrSave = ex.Message & vbNewLine & "P=" & DBWork
                Finally
                    dbvezaTable.Close()
                    dbTransaction = Nothing '20210316
                End Try
                ' On failure the message is shown and the constructor returns, so the language,
                ' log, vehicle and post-office databases are skipped.
                If ErrSave.Length > 0 Then
                    MsgBox(ErrSave)
                    Exit Sub
                End If
            End Using

            ' ErrSave and DBWork are cleared so the next database starts with a clean error state.
            ErrSave = String.Empty
            DBWork = String.Empty

            ' ovo je baza JEZICI
                DBWork = "Data Source=" & sPath & "\Jezici.sqlite;Version=3;New=True;Compress=True"
                DBWork = DBWork.Replace("\", "/")
                ' Same pattern as Baza.db, except the sorted table rows themselves are passed to
                ' UpdateTabliceJezici and no VACUUM follows.
                Using dbvezaTable As New SQLiteConnection(DBWork)
                    Try
                        dbvezaTable.Open()
                        Dim dbkomanda As SQLiteCommand = New SQLiteCommand("SELECT name, sql, type FROM SQLITE_MASTER where type='table'", dbvezaTable)
                        dbSQL = dbkomanda.ExecuteReader 'datareader

                        dtName.Rows.Clear()

                        While dbSQL.Read
                            dtName.Rows.Add(New Object() {dbSQL.Item(0), dbSQL.Item(1), dbSQL.Item(2)})
                        End While
                        dbSQL.Close()

                        ' The rows are filtered to tables and sorted by name. An empty array means
                        ' a new database.
                        Dim resRows() As DataRow = dtName.Select("type = 'table'", "naziv")

                        If resRows.Length > 0 Then ' ima tablica
                            dbTransaction = dbvezaTable.BeginTransaction
                            ErrSave = UpdateTabliceJezici(resRows, dbkomanda)
                            If ErrSave.Length = 0 Then dbTransaction.Commit() Else dbTransaction.Rollback()
                        Else
                            dbkomanda.CommandText = "PRAGMA foreign_keys = 'off'"
                            dbkomanda.ExecuteNonQuery()

                            dbTransaction = dbvezaTable.BeginTransaction
                            ErrSave = CreateBazaJezici(dbkomanda)
                            If ErrSave.Length = 0 Then dbTransaction.Commit() Else dbTransaction.Rollback()

                            dbkomanda.CommandText = "PRAGMA foreign_keys = 'on'"
                            dbkomanda.ExecuteNonQuery()
                        End If

                    Catch ex As Exception
                        If dbTransaction IsNot Nothing AndAlso dbTransaction.Connection IsNot Nothing Then
                            dbTransaction.Rollback()
                        End If
                        ' Unlike Baza.db, the message here holds only the exception text.
                        ErrSave = ex.Message
                    Finally
                        dbTransaction = Nothing '20210316

                        dbvezaTable.Close()
                    End Try

                    If ErrSave.Length > 0 Then
                        MsgBox(ErrSave)
                        Exit Sub
                    End If
                End Using

            ' ovo je baza Fakturiranje.. to je baza similar kao Baza.db početna
            ' bitno je samo da postoji sama datoteka
            If System.IO.File.Exists(Path.Combine(sPath, "FakturiranjeLog.db")) = False Then
                ' Reached only when FakturiranjeLog.db did not exist before this run. An existing
                ' file is never opened or checked here.
                ErrSave = String.Empty
                DBWork = "Data Source=" & sPath & "\FakturiranjeLog.db;Version=3;New=True;Compress=True;"
                DBWork = DBWork.Replace("\", "/")
                Using dbvezaTable As New SQLiteConnection(DBWork)
                    Try
                        dbvezaTable.Open()

                        Dim dbkomanda As SQLiteCommand = New SQLiteCommand("SELECT name, sql, type FROM SQLITE_MASTER where type='table'", dbvezaTable)
                        dbSQL = dbkomanda.ExecuteReader 'datareader

                        dtName.Rows.Clear()

                        While dbSQL.Read
                            dtName.Rows.Add(New Object() {dbSQL.Item(0), dbSQL.Item(1), dbSQL.Item(2)})
                        End While
                        dbSQL.Close()

                        Dim resRows() As DataRow = dtName.Select("type = 'table'", "naziv")

                        ' Only the create path exists. If tables are already present, nothing is
                        ' done.
                        If resRows.Length = 0 Then

                            dbTransaction = dbvezaTable.BeginTransaction
                            ErrSave = CreateBazaFakturiranjeLog(dbkomanda)
                            If ErrSave.Length = 0 Then dbTransaction.Commit() Else dbTransaction.Rollback()

                        End If

                    Catch ex As Exception
                        If dbTransaction IsNot Nothing Then
                            dbTransaction.Rollback()
                        End If
                        ErrSave = ex.Message
                    Finally
                        dbvezaTable.Close()
                        dbTransaction = Nothing '20210316
                    End Try
                    If ErrSave.Length > 0 Then
                        MsgBox(ErrSave)
                        Exit Sub
                    End If
                End Using
            End If

            ' ovo je baza Auti
            If System.IO.File.Exists(Path.Combine(sPath, "Auti.db")) = False Then
                ' Works like the log database: Auti.db is opened only when the file is missing,
                ' and its schema is created only when it has no tables.
                ErrSave = String.Empty
                DBWork = "Data Source=" & sPath & "\Auti.db;Version=3;New=True;Compress=True;"
                DBWork = DBWork.Replace("\", "/")
                Using dbvezaTable As New SQLiteConnection(DBWork)
                    Try
                        dbvezaTable.Open()

                        Dim dbkomanda As SQLiteCommand = New SQLiteCommand("SELECT name, sql, type FROM SQLITE_MASTER where type='table'", dbvezaTable)
                        dbSQL = dbkomanda.ExecuteReader 'datareader

                        dtName.Rows.Clear()

                        While dbSQL.Read
                            dtName.Rows.Add(New Object() {dbSQL.Item(0), dbSQL.Item(1), dbSQL.Item(2)})
                        End While
                        dbSQL.Close()

                        Dim resRows() As DataRow = dtName.Select("type = 'table'", "naziv")

                        If resRows.Length = 0 Then

                            dbTransaction = dbvezaTable.BeginTransaction
                            ErrSave = CreateBazaAuti(dbkomanda)
                            If ErrSave.Length = 0 Then dbTransaction.Commit() Else dbTransaction.Rollback()

                        End If

                    Catch ex As Exception
                        If dbTransaction IsNot Nothing Then
                            dbTransaction.Rollback()
                        End If
                        ErrSave = ex.Message
                    Finally
                        dbvezaTable.Close()
                        dbTransaction = Nothing '20210316
                    End Try
                    If ErrSave.Length > 0 Then
                        MsgBox(ErrSave)
                        Exit Sub
                    End If
                End Using
            End If

            ' ovo je baza Poste
            ErrSave = String.Empty
            ' Poste.sqlite has no file or table check, so CreateBazaPoste runs on every
            ' construction, possibly against a database that already holds its tables.
            DBWork = "Data Source=" & sPath & "\Poste.sqlite;Version=3;New=True;Compress=True;"
            DBWork = DBWork.Replace("\", "/")
            Using dbvezaTable As New SQLiteConnection(DBWork)

                Try
                    dbvezaTable.Open()
                    ' Foreign keys are switched off on the bare connection before the transaction
                    ' starts, for the same reason as with Baza.db.
                    Dim dbkomanda As SQLiteCommand = New SQLiteCommand("PRAGMA foreign_keys = 'off'", dbvezaTable)
                    dbkomanda.ExecuteNonQuery()

                    dbTransaction = dbvezaTable.BeginTransaction
                    ErrSave = CreateBazaPoste(dbkomanda)
                    If ErrSave.Length = 0 Then dbTransaction.Commit() Else dbTransaction.Rollback()

                    dbkomanda.CommandText = "PRAGMA foreign_keys = 'on'"
                    dbkomanda.ExecuteNonQuery()

                Catch ex As Exception
                    If dbTransaction IsNot Nothing AndAlso dbTransaction.Connection IsNot Nothing Then
                        dbTransaction.Rollback()
                    End If
                    ErrSave = ex.Message
                Finally
                    dbvezaTable.Close()
                    dbTransaction = Nothing '20210316
                End Try

                If ErrSave.Length > 0 Then
                    MsgBox(ErrSave)
                    Exit Sub
                End If

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Finds AvansRacunPorezi rows with a negative Osnovica and rewrites each one as the advance
    ''' total minus the positive bases of the same advance. For example, Ukupno 100 with positive
    ''' rows 60 and 25 sets the negative row to 15. All target rows are loaded into a DataTable
    ''' first, so the reader is closed before the same command runs the updates.
    ''' </summary>
    Private Function ProvijeraAvansi(dbkomanda As SQLiteCommand) As Byte
        Try
            ' promjene u tablici AvansRacun
            dbkomanda.CommandText = "SELECT ID, IDAvans FROM AvansRacunPorezi WHERE Osnovica <0"
            Dim dtAvansi As New DataTable("Avansi")
            dtAvansi.Columns.Add("ID", GetType(Int32))
            dtAvansi.Columns.Add("IDAvans", GetType(Int32))
            Dim dbTest As SQLiteDataReader = dbkomanda.ExecuteReader
            While dbTest.Read
                dtAvansi.Rows.Add(New Object() {dbTest(0), dbTest(1)})
            End While
            dbTest.Close()
            dbTest = Nothing


            Dim mm As Integer

            ' The parameters are filled by position: index 0 is @ID and index 1 is @IDAvans. They
            ' stay attached to the shared command after this method returns.
            dbkomanda.Parameters.Clear()
            dbkomanda.Parameters.Add(New SQLiteParameter("@ID", DbType.Int32))
            dbkomanda.Parameters.Add(New SQLiteParameter("@IDAvans", DbType.Int32))
            ' IFNULL turns a missing sum into 0. With no positive rows, the negative row therefore
            ' takes the whole Ukupno value.
            dbkomanda.CommandText = "UPDATE AvansRacunPorezi  SET Osnovica = (SELECT Ukupno FROM AvansRacun WHERE ID = @IDAvans) - (SELECT IFNULL(SUM(Osnovica), 0) FROM AvansRacunPorezi T1 WHERE T1.IDAvans = @IDAvans AND Osnovica >0) WHERE ID = @ID"
            For mm = 0 To dtAvansi.Rows.Count - 1
                dbkomanda.Parameters(0).Value = dtAvansi.Rows(mm)(0)
                dbkomanda.Parameters(1).Value = dtAvansi.Rows(mm)(1)
                ' Rows updated before an exception stay inside the caller's transaction, because
                ' the Catch below returns quietly.
                dbkomanda.ExecuteNonQuery()
            Next
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Runs the whole text of Promijene.txt from the given folder as one command, then deletes the
    ''' file so the script runs only once. If reading or execution fails, the exception is swallowed
    ''' before the delete and the file stays for the next run.
    ''' </summary>
    Private Function Promijene(_AppPath As String, dbkomanda As SQLiteCommand) As Byte
        If System.IO.File.Exists(_AppPath & "/Promijene.txt") Then
            Try
                ' FileMode.Open requires the file to exist, and the File.Exists check above
                ' ensures it does.
                Dim fs As FileStream = New FileStream(_AppPath & "/Promijene.txt", FileMode.Open)
                Dim lineReader As System.IO.StreamReader
                lineReader = New StreamReader(fs)
                Dim str As String = lineReader.ReadToEnd
                lineReader.Close()
                fs.Close()

                ' The whole file becomes a single CommandText, which System.Data.SQLite runs
                ' statement by statement when they are separated by semicolons.
                dbkomanda.CommandText = str
                dbkomanda.ExecuteNonQuery()
                File.Delete(_AppPath & "/Promijene.txt")

            Catch ex As Exception

            End Try

        End If

    End Function

End Class
