''' <summary>
''' A new incoming invoice held in memory: the header, the item lines (TablaArtikli) and the
''' document-level costs (DodatniTroskovi). Saving it is the main program's work.
''' </summary>
Public Class NovaUFaktura

    Public Property Datum As Date
    Public Property Model As String
    Public Property PozivNaBroj As String
    Public Property PartnerID As Integer
    Public Property BrojDobavljaca As String
    Public Property ElectronicID As String
    ''' <summary>True while the document is being changed; TablaArtikliCalculate waits until it is False.</summary>
    Public Property Mjenjam As Boolean
    Public Property DodatniTroskoviIDValuta As Integer = -1

    Public ReadOnly Property TablaArtikli As New DataTable("UFaktureArtikli")
    Public ReadOnly Property DodatniTroskovi As New DataTable("DokumentiDodatniTroskovi")

    Public Sub New()
        With TablaArtikli.Columns
            With .Add("rbr", GetType(Integer))
                .AutoIncrement = True
                .AutoIncrementSeed = 1
            End With
            For Each kolona In {"Sifra", "Naziv", "Dodatno", "KPD2025"}
                .Add(kolona, GetType(String))
            Next
            For Each kolona In {"ID_Artikla", "Mjera", "Grupa", "TBP", "IDSkladiste", "TBPNabava"}
                .Add(kolona, GetType(Integer))
            Next
            For Each kolona In {"Kolicina", "Cijena", "MaloprodajnaCijena", "Kupovna", "nabCijena", "KupovnaUkupno", "Rabat", "RabatPosto", "RabatUkupno",
                                "IznosSkonto", "Skonto", "SkontoPosto", "Iznos", "Ovisni", "PorezStopaNabava", "PorezNabava", "UkupnoNabava", "Ukupno"}
                .Add(kolona, GetType(Decimal))
            Next
        End With
        With DodatniTroskovi.Columns
            .Add("ID", GetType(Long))
            For Each kolona In {"IDDokument", "VrstaDokumenta", "Rbr", "Vrsta", "IDPorez", "IDValuta", "Izvor", "IDIzvornogTroska"}
                .Add(kolona, GetType(Integer))
            Next
            .Add("Razlog", GetType(String))
            .Add("SifraRazloga", GetType(String))
            For Each kolona In {"Iznos", "Osnovica", "Postotak", "PdvStopa", "PdvIznos", "IznosValuta"}
                .Add(kolona, GetType(Decimal))
            Next
            .Add("UkljuciUNabavnuCijenu", GetType(Boolean))
        End With
    End Sub

    ''' <summary>
    ''' Works out each line's totals: from the gross purchase amount KupovnaUkupno less the
    ''' RabatPosto discount (RabatUkupno) comes IznosSkonto, less Skonto the net Iznos, then the
    ''' VAT at PorezStopaNabava, UkupnoNabava, the unit purchase price nabCijena with the line's
    ''' share of the dependent costs (Ovisni), and the sales total Ukupno from Cijena.
    ''' </summary>
    Public Sub TablaArtikliCalculate()
        If Mjenjam Then Exit Sub
        For Each redak As DataRow In TablaArtikli.Select()
            Dim kolicina As Decimal = Broj(redak("Kolicina"))
            Dim rabatUkupno As Decimal = Zaokruzi(Broj(redak("KupovnaUkupno")) * Broj(redak("RabatPosto")) / 100)
            Dim iznosSkonto As Decimal = Broj(redak("KupovnaUkupno")) - rabatUkupno
            Dim iznos As Decimal = iznosSkonto - Broj(redak("Skonto"))
            Dim porez As Decimal = Zaokruzi(iznos * Broj(redak("PorezStopaNabava")) / 100)
            redak("RabatUkupno") = rabatUkupno
            redak("IznosSkonto") = iznosSkonto
            redak("Iznos") = iznos
            redak("PorezNabava") = porez
            redak("UkupnoNabava") = iznos + porez
            redak("nabCijena") = If(kolicina = 0, 0D, (iznos + Broj(redak("Ovisni"))) / kolicina)
            If Not IsDBNull(redak("Cijena")) Then redak("Ukupno") = Zaokruzi(CDec(redak("Cijena")) * kolicina)
        Next
    End Sub

    ''' <summary>
    ''' Spreads the document-level costs marked UkljuciUNabavnuCijenu (charges, Vrsta 1, add;
    ''' allowances subtract) over the lines' Ovisni in proportion to their net Iznos, the rounding
    ''' rest on the last line, and works out the lines again.
    ''' </summary>
    Public Sub OsvjeziOvisniIzDodatnihTroskova()
        Dim troskovi As Decimal = 0
        For Each trosak As DataRow In DodatniTroskovi.Select("UkljuciUNabavnuCijenu = True")
            troskovi += If(Broj(trosak("Vrsta")) = 1, 1, -1) * Broj(trosak("Iznos"))
        Next
        Dim redovi() As DataRow = TablaArtikli.Select()
        Dim osnovica As Decimal = redovi.Sum(Function(r) Broj(r("Iznos")))
        Dim raspodijeljeno As Decimal = 0
        For i = 0 To redovi.Length - 1
            Dim ovisni As Decimal = If(i = redovi.Length - 1, troskovi - raspodijeljeno,
                                       If(osnovica = 0, 0D, Zaokruzi(troskovi * Broj(redovi(i)("Iznos")) / osnovica)))
            redovi(i)("Ovisni") = ovisni
            raspodijeljeno += ovisni
        Next
        TablaArtikliCalculate()
    End Sub

    Private Shared Function Broj(ByVal vrijednost As Object) As Decimal
        Return If(IsDBNull(vrijednost), 0D, CDec(vrijednost))
    End Function

    Private Shared Function Zaokruzi(ByVal iznos As Decimal) As Decimal
        Return Math.Round(iznos, 2, MidpointRounding.AwayFromZero)
    End Function

End Class
