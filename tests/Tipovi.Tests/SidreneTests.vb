Imports Xunit

Public Class SidreneTests

    <Fact>
    Public Sub OpcijeIzvrsenogSidrenjaSeUcitajuINeMijenjaju()
        ' The application date carries a time of day, 10:30, so the round trip can show that only
        ' the date part survives. The company flag is False, so the test can show it staying False
        ' after loading.
        Dim opcije As New SidreneCijeneOpcije With {.SidreneOznakaObjekta = "P1", .SidreneDatumPrimjene = #12/1/2026 10:30#, .TvrtkaSidrenaCijena = False}
        ' The argument becomes the reference date stored in the XML, 1 Sep 2026, which the loaded
        ' object reports back.
        Dim xml = opcije.XmlOpcije(#9/1/2026#)
        ' The object is loaded with ID 4 and True as the third argument. The assertions below show
        ' that this makes the options fixed: their setters then throw.
        Dim izvrsene As New SidreneCijeneOpcije(xml, 4, True)
        Assert.Equal("P1", izvrsene.SidreneOznakaObjekta)
        Assert.Equal(#12/1/2026#, izvrsene.SidreneDatumPrimjene)
        Assert.Equal(#9/1/2026#, izvrsene.SidreneReferentniDatum)
        Assert.False(izvrsene.TvrtkaSidrenaCijena)
        Assert.Equal(4, izvrsene.ID)
        ' Assigning the value the property already holds is accepted. Only an actual change, as on
        ' the next two lines, throws.
        izvrsene.SidreneOznakaObjekta = "P1"
        Assert.Throws(Of InvalidOperationException)(Sub() izvrsene.SidreneOznakaObjekta = "P2")
        Assert.Throws(Of InvalidOperationException)(Sub() izvrsene.TvrtkaSidrenaCijena = True)
        ' The one-argument constructor ignores the stored reference date and reports today.
        Assert.Equal(Date.Today, New SidreneCijeneOpcije(xml).SidreneReferentniDatum)
        ' XML without the expected option content is rejected rather than yielding defaults.
        Assert.Throws(Of InvalidOperationException)(Function() New SidreneCijeneOpcije("<root />"))
    End Sub

    <Fact>
    Public Sub LokacijeSeSpremajuPoTvrtkiIDajuNazivDatoteke()
        Dim postavke As New SidreneLokacijePostavke()
        postavke.Lokacije.Add(New SidrenaLokacija With {.Oblik = "Prodavaonica", .Oznaka = "P1", .Adresa = "Ilica 1", .PrefiksDatoteke = "Cjenik"})
        postavke.Lokacije.Add(New SidrenaLokacija With {.Oblik = "Kiosk", .Oznaka = "K1", .Adresa = "Trg 2/3", .PrefiksDatoteke = "Kiosk"})
        ' Company 1's entry, with Vise="1", is already in the XML. The two locations are saved for
        ' company 2.
        Dim xml = postavke.SpremiXml("<Lokacije><Tvrtka ID=""1"" Vise=""1"" /></Lokacije>", 2)

        Dim ucitane = SidreneLokacijePostavke.Ucitaj(xml, 2)
        ' Company 1's flag does not carry over to company 2.
        Assert.False(ucitane.ViseLokacija)
        Assert.Equal(2, ucitane.IzvozniProfili(Nothing).Count)
        ' Name parts are prefix, form, address, code, the number, date as yyyyMMdd and time as
        ' HHmmss, joined by underscores.
        Assert.Equal("Cjenik_Prodavaonica_Ilica 1_P1_42_20261117_080000.csv", ucitane.Lokacije(0).NazivDatoteke(42, #11/17/2026 8:00#, "csv"))
        ' The slash in "Trg 2/3" becomes an underscore in the file name.
        Assert.Equal("Kiosk_Kiosk_Trg 2_3_K1_1_20261117_080000.xml", ucitane.Lokacije(1).NazivDatoteke(1, #11/17/2026 8:00#, "xml"))
        Assert.Throws(Of ArgumentException)(Sub() ucitane.Lokacije(0).NazivDatoteke(1, Date.Now, "pdf"))
        Assert.Empty(SidreneLokacijePostavke.Ucitaj(xml, 1).Lokacije)

        ' A code that differs from P1 only by a leading space and letter case makes the next save
        ' throw.
        ucitane.Lokacije(1).Oznaka = " p1"
        Assert.Throws(Of InvalidOperationException)(Sub() ucitane.SpremiXml(xml, 2))
    End Sub

    <Fact>
    Public Sub BezSpremljenihLokacijaJednaIzOpcija()
        Dim opcije As New SidreneCijeneOpcije(New SidreneCijeneOpcije With {.SidreneOblikObjekta = "Trgovina", .SidreneOznakaObjekta = "T1", .SidreneAdresaObjekta = "Vukovarska 5"}.XmlOpcije(), 3)
        ' No locations are saved for company 2, so a single location is built from the options
        ' loaded for ID 3.
        Dim lokacija = SidreneLokacijePostavke.Ucitaj("<Lokacije />", 2, opcije).Lokacije.Single()
        Assert.Equal("T1", lokacija.Oznaka)
        ' A location built this way gets the prefix "Cjenik", because none was set.
        Assert.Equal("Cjenik", lokacija.PrefiksDatoteke)
        ' Options with no object data give no location at all.
        Assert.Empty(SidreneLokacijePostavke.Ucitaj("<Lokacije />", 2, New SidreneCijeneOpcije()).Lokacije)
    End Sub
End Class
