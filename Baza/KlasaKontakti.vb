''' <summary>
''' The contact persons of one partner (PartneriKontakti). Setting IDPartner loads that partner's
''' contacts; a row added to TablicaKontakti is stored for that partner in Baza.db and gets its ID.
''' </summary>
Public Class KlasaKontakti

    Private _IDPartner As Integer
    Private _Ucitavam As Boolean

    Public ReadOnly Property TablicaKontakti As New DataTable("PartneriKontakti")

    Public Sub New()
        With TablicaKontakti.Columns
            .Add("ID", GetType(Long))
            .Add("Ime", GetType(String))
            .Add("Email", GetType(String))
            .Add("Telefoni", GetType(String))
            .Add("IDPartner", GetType(Integer))
        End With
        AddHandler TablicaKontakti.RowChanged, AddressOf UpisiNoviKontakt
    End Sub

    Public Property IDPartner As Integer
        Get
            Return _IDPartner
        End Get
        Set(ByVal value As Integer)
            _IDPartner = value
            _Ucitavam = True
            Try
                UcitajTablicu(TablicaKontakti, "SELECT ID, Ime, Email, Telefoni, IDPartner FROM PartneriKontakti WHERE IDPartner = @p0", value)
            Finally
                _Ucitavam = False
            End Try
        End Set
    End Property

    Private Sub UpisiNoviKontakt(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action <> DataRowAction.Add OrElse _Ucitavam Then Exit Sub
        e.Row("IDPartner") = _IDPartner
        UpisiRedak("PartneriKontakti", e.Row)
    End Sub

End Class
