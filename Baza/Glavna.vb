''' <summary>
''' The program's shared lookup tables, loaded from Baza.db: units (Mjere), tax rates (Porezi),
''' partners (Partneri) and the item catalogue (Artikli). A row added to TablaPartneri or
''' TablaPorezi while Popunjavam is False is written to Baza.db and gets its ID at once.
''' </summary>
Public Class Glavna

    ''' <summary>True while the tables are being filled from Baza.db; added rows are then not written.</summary>
    Public Property Popunjavam As Boolean

    Public ReadOnly Property TablaMjere As New DataTable("Mjere")
    ''' <summary>Porezi with the computed StopaUkupno = Stopa + Stopa1.</summary>
    Public ReadOnly Property TablaPorezi As New DataTable("Porezi")
    Public ReadOnly Property TablaPartneri As New DataTable("Partneri")
    ''' <summary>Artikli under the names its callers read: IDMjera, IDGrupa and IDPorez.</summary>
    Public ReadOnly Property SifrarnikArtikli As New DataTable("Artikli")

    Public Sub New()
        Popunjavam = True
        UcitajTablicu(TablaMjere, "SELECT ID, Naziv, XMLOznaka FROM Mjere")
        UcitajTablicu(TablaPorezi, "SELECT * FROM Porezi")
        TablaPorezi.Columns.Add("StopaUkupno", GetType(Decimal), "Stopa + Stopa1")
        UcitajPartnere()
        UcitajTablicu(SifrarnikArtikli, "SELECT ID, Sifra, Naziv, Mjera AS IDMjera, Grupa AS IDGrupa, TBP AS IDPorez, IDSkladiste, Cijena, MaloprodajnaCijena FROM Artikli")
        Popunjavam = False
        AddHandler TablaPorezi.RowChanged, AddressOf UpisiNoviRedak
        AddHandler TablaPartneri.RowChanged, AddressOf UpisiNoviRedak
    End Sub

    Private Sub UpisiNoviRedak(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso Not Popunjavam Then UpisiRedak(CType(sender, DataTable).TableName, e.Row)
    End Sub

    ''' <summary>
    ''' The value of column vratiKolona of the first partner whose column kolona equals vrijednost,
    ''' read from Baza.db; Nothing when no partner matches.
    ''' </summary>
    Public Function DajParametarPartneri(ByVal kolona As String, ByVal vrijednost As String, ByVal vratiKolona As String) As String
        Using db As New SQLiteConnection(Tipovi.bOpcijeLokalno.ConnectionString)
            db.Open()
            Using cmd As New SQLiteCommand("SELECT " & vratiKolona & " FROM Partneri WHERE " & kolona & " = @vrijednost ORDER BY ID LIMIT 1", db)
                cmd.Parameters.AddWithValue("@vrijednost", vrijednost)
                Dim rezultat = cmd.ExecuteScalar()
                If rezultat Is Nothing OrElse IsDBNull(rezultat) Then Return Nothing
                Return rezultat.ToString
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens a round of partner changes; with ucitaj True TablaPartneri is first reloaded from
    ''' Baza.db.
    ''' </summary>
    Public Sub ZapocniObraduPartnera(ByVal ucitaj As Boolean)
        If ucitaj Then UcitajPartnere()
    End Sub

    ''' <summary>
    ''' Closes a round of partner changes; with ucitaj True TablaPartneri is reloaded from Baza.db.
    ''' </summary>
    Public Sub ZavrsiObraduPartnera(ByVal ucitaj As Boolean)
        If ucitaj Then UcitajPartnere()
    End Sub

    Private Sub UcitajPartnere()
        Dim bilo As Boolean = Popunjavam
        Popunjavam = True
        Try
            UcitajTablicu(TablaPartneri, "SELECT * FROM Partneri")
        Finally
            Popunjavam = bilo
        End Try
    End Sub

End Class
