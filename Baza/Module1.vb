''' <summary>
''' Helpers of the database layer. Like the Tipovi classes, every class here reaches Baza.db
''' through the program's OpcijeLokalno (Tipovi.bOpcijeLokalno).ConnectionString.
''' </summary>
Public Module Module1

    ''' <summary>
    ''' Escapes &amp;, &lt;, &gt;, quotes and apostrophes so the text can stand inside XML.
    ''' </summary>
    Public Function FormatXml(ByVal tekst As String) As String
        Return Security.SecurityElement.Escape(tekst)
    End Function

    ''' <summary>
    ''' Builds a complete SQL IN list, parentheses included, from one column of the rows, e.g.
    ''' "(1,2,3)". Text values are quoted.
    ''' </summary>
    Public Function DajDataRowsSqlIn(ByVal redovi() As DataRow, ByVal kolona As String) As String
        Return "(" & String.Join(",", redovi.Select(Function(r) If(TypeOf r(kolona) Is String, "'" & r(kolona).ToString.Replace("'", "''") & "'",
                                                                 Convert.ToString(r(kolona), Globalization.CultureInfo.InvariantCulture)))) & ")"
    End Function

    ''' <summary>
    ''' Fills the table from Baza.db; the values are handed in as parameters @p0, @p1, ...
    ''' </summary>
    Friend Sub UcitajTablicu(ByVal tablica As DataTable, ByVal sql As String, ParamArray vrijednosti() As Object)
        Using db As New SQLiteConnection(Tipovi.bOpcijeLokalno.ConnectionString)
            Using adapter As New SQLiteDataAdapter(sql, db)
                For i = 0 To vrijednosti.Length - 1
                    adapter.SelectCommand.Parameters.AddWithValue("@p" & i.ToString, vrijednosti(i))
                Next
                tablica.Clear()
                adapter.Fill(tablica)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts a new row into the Baza.db table of that name, with the row's filled columns, and
    ''' copies back the ID and the database defaults of the columns left empty.
    ''' </summary>
    Friend Sub UpisiRedak(ByVal nazivTablice As String, ByVal redak As DataRow)
        Dim kolone = redak.Table.Columns.Cast(Of DataColumn).Where(Function(k) k.Expression = String.Empty AndAlso
                                                                        Not String.Equals(k.ColumnName, "ID", StringComparison.OrdinalIgnoreCase) AndAlso
                                                                        Not IsDBNull(redak(k))).ToList
        Dim sql As String = "INSERT INTO " & nazivTablice & " (" & String.Join(", ", kolone.Select(Function(k) k.ColumnName)) &
            ") VALUES (" & String.Join(", ", kolone.Select(Function(k) "@p" & k.Ordinal.ToString)) & ");" &
            "SELECT * FROM " & nazivTablice & " WHERE ID = last_insert_rowid()"
        Using db As New SQLiteConnection(Tipovi.bOpcijeLokalno.ConnectionString)
            db.Open()
            Using cmd As New SQLiteCommand(sql, db)
                For Each kolona In kolone
                    cmd.Parameters.AddWithValue("@p" & kolona.Ordinal.ToString, redak(kolona))
                Next
                Using reader = cmd.ExecuteReader()
                    reader.Read()
                    For i = 0 To reader.FieldCount - 1
                        Dim kolona = redak.Table.Columns(reader.GetName(i))
                        If kolona IsNot Nothing AndAlso kolona.Expression = String.Empty AndAlso IsDBNull(redak(kolona)) Then redak(kolona) = reader(i)
                    Next
                End Using
            End Using
        End Using
        redak.AcceptChanges()
    End Sub

End Module
