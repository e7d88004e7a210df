/*
 * Loads the texts of one language into string backing fields once, in the constructor, through one
 * connection that is closed before the constructor returns. Rows are read in a fixed order: the
 * Veznik column of Jezici, then the first IznosiGrupe row, then Rijeci, then Sucelje. Each name
 * and value goes through PostaviTekst, so a later source overwrites an earlier one with the same
 * name. SetProperty works the other way and writes one text back to Rijeci on a connection of its
 * own. It leaves the in-memory field as it is.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Jezici
{
    /// <summary>
    /// Texts of one language from Jezici.sqlite: the amount words (Jezici.Veznik, IznosiGrupe),
    /// the printed labels (Rijeci) and the interface labels (Sucelje). Rijeci and Sucelje rows
    /// are matched to properties by Sta; a text with no row keeps its default.
    /// </summary>
    public partial class TrenutniJezik
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// This supplies ConnectionStringJezici, which both loading and SetProperty use.
        /// </summary>
        private readonly Tipovi.OpcijeLokalno bOpcijeLokalno;
        /// <summary>
        /// Only Dispose touches this connection here. Dispose releases it and sets it back to null.
        /// </summary>
        private SQLiteConnection dbBrojevi;
        /// <summary>
        /// This holds the rows of every language, ordered by ID, and stays filled after
        /// construction.
        /// </summary>
        private DataTable _TablicaJezici;
        /// <summary>
        /// SetProperty uses this language ID as the key of every row it writes.
        /// </summary>
        private int _IDJezik;

        /// <summary>
        /// Each field name is "_" plus a column name of IznosiGrupe or a Sta value. For example, an
        /// IznosiGrupe column Sto sets _Sto. Renaming a field breaks its loading without any error.
        /// </summary>
        private string _Veznik = "i";
        private string _Sto = "sto";
        private string _StoM = "stotine";
        private string _Tisuca = "tisuća";
        private string _TisucaM = "tisuće";
        private string _Milion = "milijun";
        private string _MilionM = "milijuna";
        private string _Milijarda = "milijarda";
        private string _MilijardaM = "milijarda";
        private string _FaktureDatumRacunaTekst = "Datum računa : ";
        private string _PonudeDatumPonudeTekst = "Datum ponude : ";
        private string _RekapitulacijaPorez = "Porez";
        private string _RekapitulacijaOsnovica = "Osnovica";
        private string _RekapitulacijaIznos = "Iznos";
        private string _PonudeIzradioTekst = "Izradio";
        private string _FaktureIzradioTekst = "Izradio";
        private string _PozivNaBroj = "Mod. i poz. na br. : ";
        private string _VALUTA_TEXT = "Valuta : ";
        private string _TECAJ_TEXT = "Tečaj   : ";
        private string _IspisSlovimaTekst = "slovima : ";
        private string _IspisVATTekst = "VAT : ";
        private string _IspisDostavnoVoziloTekst = "Dostavno vozilo :";
        private string _IspisTelTekst = "Tel : ";
        private string _IspisMobTekst = "Mob : ";
        private string _IspisTelefonFooterTekst = "TEL:";
        private string _IspisMobitelFooterTekst = "MOB: ";
        private string _IBAN_TEXT = "IBAN : ";
        private string _SWIFT_TEXT = "SWIFT : ";
        private string _OIB_TEXT = "OIB : ";
        private string _PDV_ID = "PDV ID : ";
        private string _BrojRacuna = "RAČUN br. ";
        private string _BrojPonude = "PONUDA br. ";
        private string _DevizniRacun = "Dev.rn. : ";
        private string _ZiroRacun = "ž.r. ";
        private string _RobuPredao = "Robu predao :";
        private string _RobuPreuzeo = "Robu preuzeo :";
        private string _DokumentUkupno = "UKUPNO ZA PLATITI :";
        private string _RabatUkupno = "RABAT :";
        private string _PopustUkupno = "POPUST :";
        private string _PorezUkupno = "POREZ :";
        private string _IznosUkupno = "UKUPNO :";
        private string _PrenosNaSljedecuStranu = "Prijenos na sljedeću stranicu   ";
        private string _DonosSaPrethodneStrane = "Donos sa prethodne stranice   ";
        private string _Stranica = "Stranica ";
        private string _NacinPlacanja = "Način plaćanja : ";
        private string _Storno = "STORNO";
        private string _PorezKolona = "Porez";
        private string _PorezIznosKolona = "Porez iznos";
        private string _PorezPlusIznosKolona = "Porez";
        private string _Iznos = "Iznos";
        private string _IznosIznos = "IZNOS :";
        private string _NabavnaCijena = "Nab.cijena";
        private string _CijenaMinusRabat = "Cij.-Rab.";
        private string _RabatIznos = "Rabat";
        private string _RabatPosto = "Rabat (%)";
        private string _PopustIznos = "Popust";
        private string _PopustPosto = "Popust (%)";
        private string _Cijena = "Cijena";
        private string _Kolicina = "Količina";
        private string _MjernaJedinica = "Mjera";
        private string _KataloskiBroj = "Kat.br.";
        private string _NazivArtikla = "Naziv artikla / usluge";
        private string _Sifra = "Šifra";
        private string _Rbr = "Rbr.";
        private string _MB = "MB : ";
        private string _DatumIsporuke = "Datum isporuke :";
        private string _ValutaPlacanja = "Valuta plaćanja : ";
        /// <summary>
        /// Fields without an initializer stay null until a Rijeci or Sucelje row supplies them.
        /// </summary>
        private string _Global_Adresa;
        private string _Global_Artikli;
        private string _Global_Cijena;
        private string _KolicinaPoruka;
        private string _Global_Cisti;
        private string _Global_CistiSve;
        private string _Global_Banka;
        private string _Global_Brisi;
        private string _Global_BrisiSve;
        private string _Global_Broj;
        private string _Global_btnBrisiOznacene;
        private string _Global_btnIspis;
        private string _Global_btnPregledIspisa;

        public TrenutniJezik(Tipovi.OpcijeLokalno opcijeLokalno, int idJezik)
        {
            bOpcijeLokalno = opcijeLokalno;
            _IDJezik = idJezik;
            using (var con = new SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici))
            {
                con.Open();
                _TablicaJezici = new DataTable("Jezici");
                new SQLiteDataAdapter("SELECT * FROM Jezici ORDER BY ID", con).Fill(_TablicaJezici);
                // The Veznik column is optional; without it _Veznik keeps "i".
                if (_TablicaJezici.Columns.Contains("Veznik"))
                {
                    // The filter text is built from the integer ID. When no language has that ID,
                    // no row matches and the default stays.
                    foreach (DataRow red in _TablicaJezici.Select("ID = " + idJezik)) PostaviTekst("Veznik", red["Veznik"]);
                }

                // This one command is reused for Rijeci and Sucelje below, and @IDJezik stays
                // bound for those queries.
                var cmd = new SQLiteCommand("SELECT * FROM IznosiGrupe WHERE IDJezik = @IDJezik", con);
                cmd.Parameters.AddWithValue("@IDJezik", idJezik);
                using (var citac = cmd.ExecuteReader())
                {
                    // Only the first matching row is read. Each of its columns is offered by name,
                    // and names with no string field are ignored.
                    if (citac.Read())
                    {
                        for (int i = 0; i < citac.FieldCount; i++) PostaviTekst(citac.GetName(i), citac.GetValue(i));
                    }
                }

                // Sucelje is read after Rijeci, so when both have the same Sta, the Sucelje value
                // wins.
                foreach (string tablica in new[] { "Rijeci", "Sucelje" })
                {
                    // The table name comes only from the fixed array above, so the concatenated
                    // SQL names just these two tables.
                    cmd.CommandText = "SELECT Sta, Vrijednost FROM " + tablica + " WHERE IDJezik = @IDJezik";
                    // Each reader is disposed before the command text changes and the command runs
                    // again.
                    using (var citac = cmd.ExecuteReader())
                    {
                        while (citac.Read()) PostaviTekst(citac.GetValue(0).ToString(), citac.GetValue(1));
                    }
                }
            }
        }

        /// <summary>
        /// Sets the backing field of the text named sta, without storing it again. Names that are
        /// no text of this class, such as IDJezik, are skipped.
        /// </summary>
        private void PostaviTekst(string sta, object vrijednost)
        {
            // The lookup is case-sensitive, so Sta must match the field name exactly, minus the
            // underscore.
            FieldInfo polje = GetType().GetField("_" + sta, BindingFlags.Instance | BindingFlags.NonPublic);
            // A DBNull value keeps the current text. Any other value is stored through ToString,
            // so a number 5 becomes "5".
            if (polje != null && polje.FieldType == typeof(string) && !(vrijednost is DBNull)) polje.SetValue(this, vrijednost.ToString());
        }

        /// <summary>
        /// Stores a text for the current language. vrsta 0, the only kind the setters pass, is a
        /// printed label in Rijeci.
        /// </summary>
        private void SetProperty(string sta, string vrijednost, int vrsta)
        {
            // Each write opens and closes its own connection.
            using (var con = new SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici))
            {
                con.Open();
                var cmd = new SQLiteCommand("UPDATE Rijeci SET Vrijednost = @Vrijednost WHERE IDJezik = @IDJezik AND Sta = @Sta", con);
                // A null value is stored as an empty string, so the next load sets that text to ""
                // instead of its default.
                cmd.Parameters.AddWithValue("@Vrijednost", vrijednost ?? string.Empty);
                cmd.Parameters.AddWithValue("@IDJezik", _IDJezik);
                cmd.Parameters.AddWithValue("@Sta", sta);
                // ExecuteNonQuery returns the count of changed rows. A count of 0 means Rijeci has
                // no row for this language and Sta, so one is inserted.
                if (cmd.ExecuteNonQuery() == 0)
                {
                    // The insert reuses the three parameters already bound to the command.
                    cmd.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) VALUES (@IDJezik, @Sta, @Vrijednost)";
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// CallerMemberName fills in the name of the calling property when no name is passed.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Nulling the field after disposal makes a second call do nothing.
        /// </summary>
        public void Dispose()
        {
            if (dbBrojevi != null)
            {
                dbBrojevi.Dispose();
                dbBrojevi = null;
            }
        }
    }
}
