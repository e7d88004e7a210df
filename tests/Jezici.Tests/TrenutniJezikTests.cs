/*
 * Tests TrenutniJezik against a real SQLite database that UpdateBaze.DatabaseSchemaInstaller
 * creates in a temporary folder. xUnit builds a new class instance for each test, so each test
 * gets its own folder and database. Upit runs raw SQL to seed or inspect rows, and Dispose
 * releases the file so the folder can be deleted. The tests cover reading words for a language,
 * keeping text set for one language, and choosing the DajStringBroj column by Sta.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using Xunit;

namespace Jezici.Tests
{
    /// <summary>Each test gets a fresh Jezici.sqlite from UpdateBaze in its own folder.</summary>
    public class TrenutniJezikTests : IDisposable
    {
        /// <summary>
        /// The "N" format gives 32 hex digits with no hyphens, so concurrent runs never share a
        /// folder.
        /// </summary>
        private readonly string mapa = Path.Combine(Path.GetTempPath(), "JeziciTest_" + Guid.NewGuid().ToString("N"));
        private readonly Tipovi.OpcijeLokalno lokalno;

        public TrenutniJezikTests()
        {
            Directory.CreateDirectory(mapa);
            // Called only to create the database in mapa, which must exist before lokalno opens
            // it.
            new UpdateBaze.DatabaseSchemaInstaller(0, mapa);
            lokalno = new Tipovi.OpcijeLokalno(mapa, false, mapa);
        }

        private object Upit(string sql)
        {
            using (var con = new SQLiteConnection(lokalno.ConnectionStringJezici))
            {
                con.Open();
                // ExecuteScalar returns null for INSERT and UPDATE, and SQLite returns COUNT(*) as
                // a long, hence 1L below.
                return new SQLiteCommand(sql, con).ExecuteScalar();
            }
        }

        [Fact]
        public void JezikDajeSvojeRijeciIIznose()
        {
            // This row is seeded only for language 4, so language 3 reads Global_Broj as null, and
            // Global_Broj_Dvotocka is expected to append " :".
            Upit("INSERT INTO Sucelje (IDJezik, Sta, Vrijednost) VALUES (4, 'Global_Broj', 'Number')");
            using (var jezik = new TrenutniJezik(lokalno, 4))
            {
                Assert.Equal(4, jezik.IDJezik);
                Assert.Equal(4, jezik.TablaJezici.Rows.Count);
                Assert.Equal("and", jezik.Veznik);
                Assert.Equal("thousand", jezik.Tisuca);
                Assert.Equal("billions", jezik.MilijardaM);
                Assert.Equal("RAČUN br. ", jezik.BrojRacuna);
                Assert.Equal("Robu predao :", jezik.RobuPredao);
                Assert.Equal("Number :", jezik.Global_Broj_Dvotocka);
            }
            using (var jezik = new TrenutniJezik(lokalno, 3))
            {
                Assert.Equal("tisoč", jezik.Tisuca);
                Assert.Null(jezik.Global_Broj);
            }
        }

        [Fact]
        public void PostavljenTekstOstajeZaTajJezik()
        {
            var imena = new List<string>();
            using (var jezik = new TrenutniJezik(lokalno, 4))
            {
                // Records property names in order, so the assertion also checks one event per
                // setter.
                jezik.PropertyChanged += (s, e) => imena.Add(e.PropertyName);
                jezik.FaktureDatumRacunaTekst = "Invoice date : ";
                jezik.PozivNaBroj = "Reference : ";
            }
            Assert.Equal(new[] { "FaktureDatumRacunaTekst", "PozivNaBroj" }, imena);
            Assert.Equal(1L, Upit("SELECT COUNT(*) FROM Rijeci WHERE IDJezik = 4 AND Sta = 'PozivNaBroj'"));
            // A fresh instance has to re-read the database, which shows the values were saved and
            // not merely cached.
            using (var jezik = new TrenutniJezik(lokalno, 4))
            {
                Assert.Equal("Invoice date : ", jezik.FaktureDatumRacunaTekst);
                Assert.Equal("Reference : ", jezik.PozivNaBroj);
            }
            // Language 1 still gives its own defaults, so the writes went only to language 4.
            using (var jezik = new TrenutniJezik(lokalno, 1))
            {
                Assert.Equal("Datum računa : ", jezik.FaktureDatumRacunaTekst);
                Assert.Equal("Mod. i poz. na br. : ", jezik.PozivNaBroj);
            }
        }

        [Fact]
        public void DajStringBrojCitaStupacPoSta()
        {
            // Makes the Jedinicno column for 2 differ from the other forms, so the assertions can
            // show that Sta 3 reads that column.
            Upit("UPDATE IznosiBroj SET Jedinicno = 'two' WHERE IDJezik = 4 AND Broj = 2");
            using (var jezik = new TrenutniJezik(lokalno, 4))
            {
                Assert.Equal("two", jezik.DajStringBroj(2, 3));
                Assert.Equal("dvije", jezik.DajStringBroj(2, 2));
                Assert.Equal("dva", jezik.DajStringBroj(2, 1));
                Assert.Equal("dvije", jezik.DajStringBroj(2, 0));
                // An unknown Sta, or a Broj with no row, gives an empty string rather than an
                // exception.
                Assert.Equal("", jezik.DajStringBroj(2, 7));
                Assert.Equal("", jezik.DajStringBroj(999, 3));
                // Lookups must still work after Dispose, and the using block then disposes a
                // second time.
                jezik.Dispose();
                Assert.Equal("two", jezik.DajStringBroj(2, 3));
            }
            using (var jezik = new TrenutniJezik(lokalno, 1))
            {
                Assert.Equal("dva", jezik.DajStringBroj(2, 3));
            }
        }

        public void Dispose()
        {
            // Pooled connections and unfinalized objects can keep the file open. A deletion that
            // still fails is ignored so the test does not fail.
            SQLiteConnection.ClearAllPools();
            GC.Collect();
            GC.WaitForPendingFinalizers();
            try { Directory.Delete(mapa, true); } catch (IOException) { }
        }
    }
}
