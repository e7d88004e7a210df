/*
 * Holds the texts of the currently selected language in private fields of this partial class:
 * words for spelling out amounts (category Broj), labels for printed documents (category Rijec)
 * and interface captions (category Sucelje). DajStringBroj is the one member that reads a
 * database. It looks up a number's word in the IznosiBroj table, filtered by the language id in
 * _IDJezik, over a SQLite connection it creates on first use and keeps open between calls. Setters
 * differ in what follows the store: some call SetProperty and then NotifyPropertyChanged, some
 * only notify, and the rest only store, so listeners hear about changes from the first two groups
 * alone. The _Dvotocka properties are computed from another text on every read and stay current
 * through notifications raised by their source setters.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Runtime.CompilerServices;

namespace Jezici
{
    public partial class TrenutniJezik : INotifyPropertyChanged, System.IDisposable
    {
        /// <summary>
        /// Returns the DataTable kept in _TablicaJezici. The setter body is empty, so an assignment
        /// such as TablaJezici = t compiles but the property keeps returning the table it had
        /// before.
        /// </summary>
        public DataTable TablaJezici
        {
            get
            {
                // The getter hands out the DataTable object itself, not a copy, because DataTable
                // is a reference type. A caller that adds or removes rows changes the table that
                // every other reader of TablaJezici sees.
                return _TablicaJezici;
            }
            set
            {
            }
        }
        /// <summary>
        /// This is the id of the selected language. DajStringBroj filters IznosiBroj rows by it.
        /// </summary>
        public int IDJezik
        {
            get
            {
                // Reads the same _IDJezik field that DajStringBroj binds to @IDJezik, so the id
                // returned here is always the id the next lookup will use.
                return _IDJezik;
            }
            // Assigning IDJezik stores nothing. The selected language changes only when _IDJezik
            // itself is written, and the lookups follow that field.
            set
            {
            }
        }
        /// <summary>
        /// Returns the word used when spelling out amounts for the number Broj in the current
        /// language, taken from the IznosiBroj table. The result is an empty string when no row
        /// matches, when the chosen column is NULL, or when opening the connection or running the
        /// query throws.
        /// </summary>
        public string DajStringBroj(int Broj, int sta)
        {
            // Starting from string.Empty means every exit that skips the assignment below returns
            // "" and never null, whether no row matched, an exception was thrown or sta was
            // unknown. Callers can therefore concatenate the result directly.
            string rezultat = string.Empty;
            // The connection is created once and kept in dbBrojevi, so repeated calls while an
            // amount is spelled out reuse it instead of connecting again.
            if (dbBrojevi == null)
            {
                // dbBrojevi is built from bOpcijeLokalno.ConnectionStringJezici only while it is
                // null. After that the same object is reused, so a later change of that connection
                // string does not reach this method unless dbBrojevi is set back to null.
                dbBrojevi = new SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici);
            }

            // The try covers opening, building the text, running and reading, and the empty catch
            // swallows every exception. A word absent from the table and a database that cannot be
            // read therefore look the same to the caller: both return "".
            try
            {
                // The connection is opened only if it is not already open. It stays open after the
                // call so the next lookup can use it.
                if (dbBrojevi.State != ConnectionState.Open)
                {
                    // The check compares against Open rather than Closed. A connection that an
                    // earlier failure left Closed or Broken therefore gets Open called on it again
                    // on the next call, instead of being skipped.
                    dbBrojevi.Open();
                }

                // IFNULL turns a NULL column into '' in the query itself, so ToString below gives
                // an empty word rather than the text of a database null.
                string sSQL = "SELECT IFNULL(";
                // sta picks which column is read: 3 Jedinicno, 2 Tisuca, 1 Milion, 0 Milijarda.
                // For example, sta = 2 with Broj = 5 reads the Tisuca column of the row where Broj
                // is 5 for the current language.
                switch (sta)
                {
                    // A value of sta other than 3, 2, 1 or 0 matches no case, so sSQL stays the
                    // bare "SELECT IFNULL(" prefix. SQLite rejects that text when the command
                    // runs, and the catch turns the error into the empty result.
                    case 3:
                        {
                            // All four cases append the same FROM and WHERE clause and differ only
                            // in the column named inside IFNULL. Adding a scale column means
                            // adding a case with this same tail and a new sta value.
                            sSQL = sSQL + "Jedinicno,'') FROM IznosiBroj WHERE Broj = @Broj AND IDJezik = @IDJezik";
                            break;
                        }

                    case 2:
                        {
                            sSQL = sSQL + "Tisuca,'') FROM IznosiBroj WHERE Broj = @Broj AND IDJezik = @IDJezik";
                            break;
                        }

                    case 1:
                        {
                            sSQL = sSQL + "Milion,'') FROM IznosiBroj WHERE Broj = @Broj AND IDJezik = @IDJezik";
                            break;
                        }

                    case 0:
                        {
                            sSQL = sSQL + "Milijarda,'') FROM IznosiBroj WHERE Broj = @Broj AND IDJezik = @IDJezik";
                            break;
                        }
                }

                using SQLiteCommand cmdCommand = new SQLiteCommand(sSQL, dbBrojevi);
                // Broj and the language id are passed as parameters. Only the column name is
                // spliced into the text, and it always comes from the fixed choices above.
                cmdCommand.Parameters.AddWithValue("@Broj", Broj);
                // The lookup uses whatever _IDJezik holds at call time, so after the language
                // changes the same Broj returns that language's word.
                cmdCommand.Parameters.AddWithValue("@IDJezik", _IDJezik);
                // ExecuteScalar returns null when no row matches Broj and the language. In that
                // case the result stays empty.
                if (cmdCommand.ExecuteScalar() != null)
                {
                    // ExecuteScalar runs the query again here to read the value whose presence the
                    // check above confirmed, with the same two parameters bound. It yields the
                    // first column of the first row, so if IznosiBroj holds two rows for one Broj
                    // and language, the first row returned is the word used.
                    rezultat = cmdCommand.ExecuteScalar().ToString();
                }
            }
            catch (Exception)
            {
            }

            // The command is disposed by its using declaration when the try block ends, on success
            // or on failure. dbBrojevi is neither closed nor disposed here and stays open on the
            // object between calls.
            return rezultat;
        }

        /// <summary>
        /// DefaultValue is metadata for designers and serializers, for example a property grid's
        /// Reset command and its bold marking of non-default values. The attribute does not put "i"
        /// into _Veznik by itself.
        /// </summary>
        [System.ComponentModel.DefaultValue("i")]
        [System.ComponentModel.Category("Broj")]
        public string Veznik
        {
            get
            {
                return _Veznik;
            }
            set
            {
                // Stores the value with no change notification, as the Sto, StoM, Tisuca, TisucaM,
                // Milion and MilionM setters also do. A binding to these words refreshes only when
                // it reads them again.
                _Veznik = value;
            }
        }

        /// <summary>
        /// The Broj words come in pairs, a base property and an M property holding another form of
        /// the same word, as the defaults show: Sto "sto" with StoM "stotine", and Tisuca "tisuća"
        /// with TisucaM "tisuće".
        /// </summary>
        [System.ComponentModel.DefaultValue("sto")]
        [System.ComponentModel.Category("Broj")]
        public string Sto
        {
            get
            {
                return _Sto;
            }
            set
            {
                _Sto = value;
            }
        }

        [System.ComponentModel.DefaultValue("stotine")]
        [System.ComponentModel.Category("Broj")]
        public string StoM
        {
            get
            {
                return _StoM;
            }
            set
            {
                _StoM = value;
            }
        }

        /// <summary>
        /// These properties share names with the IznosiBroj columns that DajStringBroj reads, but
        /// they are separate values. Setting Tisuca here does not change what DajStringBroj returns
        /// for sta = 2, which still comes from the database row.
        /// </summary>
        [System.ComponentModel.DefaultValue("tisuća")]
        [System.ComponentModel.Category("Broj")]
        public string Tisuca
        {
            get
            {
                return _Tisuca;
            }
            set
            {
                _Tisuca = value;
            }
        }

        [System.ComponentModel.DefaultValue("tisuće")]
        [System.ComponentModel.Category("Broj")]
        public string TisucaM
        {
            get
            {
                return _TisucaM;
            }
            set
            {
                _TisucaM = value;
            }
        }

        /// <summary>
        /// Milion and MilionM follow the same pair pattern, with the defaults "milijun" and
        /// "milijuna", and both setters only store.
        /// </summary>
        [System.ComponentModel.DefaultValue("milijun")]
        [System.ComponentModel.Category("Broj")]
        public string Milion
        {
            get
            {
                return _Milion;
            }
            set
            {
                _Milion = value;
            }
        }

        [System.ComponentModel.DefaultValue("milijuna")]
        [System.ComponentModel.Category("Broj")]
        public string MilionM
        {
            get
            {
                return _MilionM;
            }
            set
            {
                _MilionM = value;
            }
        }

        [System.ComponentModel.DefaultValue("milijarda")]
        [System.ComponentModel.Category("Broj")]
        public string Milijarda
        {
            get
            {
                return _Milijarda;
            }
            set
            {
                _Milijarda = value;
                // The string passed here must match the property name exactly. If the property is
                // renamed and the literal is not, the notification carries a name that no binding
                // listens to, and bound controls keep the old word.
                NotifyPropertyChanged("Milijarda");
            }
        }

        [System.ComponentModel.DefaultValue("milijarda")]
        [System.ComponentModel.Category("Broj")]
        public string MilijardaM
        {
            get
            {
                return _MilijardaM;
            }
            set
            {
                _MilijardaM = value;
                // MilijardaM notifies under its own name only. Changing Milijarda does not
                // announce MilijardaM, and the reverse holds as well.
                NotifyPropertyChanged("MilijardaM");
            }
        }

        /// <summary>
        /// In the Rijec category, Category groups the printed labels in a property grid and
        /// Description supplies the help text shown there. Neither attribute affects the value the
        /// getter returns.
        /// </summary>
        [System.ComponentModel.DefaultValue("Datum računa : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Datum računa\" na ispisu izlaznog računa")]
        public string FaktureDatumRacunaTekst
        {
            get
            {
                return _FaktureDatumRacunaTekst;
            }
            set
            {
                _FaktureDatumRacunaTekst = value;
                // The new text is passed to SetProperty before the change is announced, so
                // listeners reacting to the notification see a value that has already been handed
                // on. The same order holds in the other setters that call SetProperty.
                SetProperty("FaktureDatumRacunaTekst", _FaktureDatumRacunaTekst, 0);
                NotifyPropertyChanged("FaktureDatumRacunaTekst");
            }
        }

        [System.ComponentModel.DefaultValue("Datum ponude : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Datum ponude\" na ispisu ponude kupcu")]
        public string PonudeDatumPonudeTekst
        {
            get
            {
                return _PonudeDatumPonudeTekst;
            }
            set
            {
                _PonudeDatumPonudeTekst = value;
                // Follows the same sequence as FaktureDatumRacunaTekst: store the value, hand it
                // to SetProperty with the property name and 0, then notify. All eight SetProperty
                // calls in this class pass 0 as the third argument.
                SetProperty("PonudeDatumPonudeTekst", _PonudeDatumPonudeTekst, 0);
                NotifyPropertyChanged("PonudeDatumPonudeTekst");
            }
        }

        [System.ComponentModel.DefaultValue("Porez")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Naslov kolone \"Porez\" u rekapitulaciji poreza na ispisu ponude i izlaznog računa")]
        public string RekapitulacijaPorez
        {
            get
            {
                return _RekapitulacijaPorez;
            }
            set
            {
                _RekapitulacijaPorez = value;
                // RekapitulacijaPorez and PorezKolona both default to "Porez" but live in separate
                // fields. A translation set here does not change the text PorezKolona holds, and
                // the reverse is also true.
                SetProperty("RekapitulacijaPorez", _RekapitulacijaPorez, 0);
                NotifyPropertyChanged("RekapitulacijaPorez");
            }
        }

        [System.ComponentModel.DefaultValue("Osnovica")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Naslov kolone \"Osnovica\" u rekapitulaciji poreza na ispisu ponude i izlaznog računa")]
        public string RekapitulacijaOsnovica
        {
            get
            {
                return _RekapitulacijaOsnovica;
            }
            set
            {
                _RekapitulacijaOsnovica = value;
                SetProperty("RekapitulacijaOsnovica", _RekapitulacijaOsnovica, 0);
                NotifyPropertyChanged("RekapitulacijaOsnovica");
            }
        }

        [System.ComponentModel.DefaultValue("Iznos")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Naslov kolone \"Iznos\" u rekapitulaciji poreza na ispisu ponude i izlaznog računa")]
        public string RekapitulacijaIznos
        {
            get
            {
                return _RekapitulacijaIznos;
            }
            set
            {
                _RekapitulacijaIznos = value;
                // In the same way, RekapitulacijaIznos and the Iznos column text share the default
                // "Iznos" but are stored and set independently.
                SetProperty("RekapitulacijaIznos", _RekapitulacijaIznos, 0);
                NotifyPropertyChanged("RekapitulacijaIznos");
            }
        }

        [System.ComponentModel.DefaultValue("Izradio")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Izradio\" na ispisu ponude kupcu")]
        public string PonudeIzradioTekst
        {
            get
            {
                return _PonudeIzradioTekst;
            }
            set
            {
                _PonudeIzradioTekst = value;
                // PonudeIzradioTekst and FaktureIzradioTekst start from the same default,
                // "Izradio". They are handed to SetProperty under different names, so the two can
                // hold different texts.
                SetProperty("PonudeIzradioTekst", _PonudeIzradioTekst, 0);
                NotifyPropertyChanged("PonudeIzradioTekst");
            }
        }

        [System.ComponentModel.DefaultValue("Izradio")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Izradio\" na ispisu izlaznog računa")]
        public string FaktureIzradioTekst
        {
            get
            {
                return _FaktureIzradioTekst;
            }
            set
            {
                _FaktureIzradioTekst = value;
                SetProperty("FaktureIzradioTekst", _FaktureIzradioTekst, 0);
                NotifyPropertyChanged("FaktureIzradioTekst");
            }
        }

        /// <summary>
        /// Like most labels here, the default ends in ": " with a trailing space. That space is
        /// part of the stored text, so text placed directly after the label is kept apart from the
        /// colon.
        /// </summary>
        [System.ComponentModel.DefaultValue("Mod. i poz. na br. : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Model i poziv na broj\" na ispisu ponude i izlaznog računa")]
        public string PozivNaBroj
        {
            get
            {
                return _PozivNaBroj;
            }
            set
            {
                _PozivNaBroj = value;
                SetProperty("PozivNaBroj", _PozivNaBroj, 0);
                NotifyPropertyChanged("PozivNaBroj");
            }
        }

        [System.ComponentModel.DefaultValue("Valuta : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred naziva valute na ispisu inozemne ponude i izlaznog računa")]
        public string VALUTA_TEXT
        {
            get
            {
                return _VALUTA_TEXT;
            }
            set
            {
                _VALUTA_TEXT = value;
                // This setter and the ones after it in the Rijec category only raise the
                // notification. Unlike the texts above, they do not call SetProperty.
                NotifyPropertyChanged("VALUTA_TEXT");
            }
        }

        [System.ComponentModel.DefaultValue("Tečaj   : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred iznosa tečaja na ispisu inozemne ponude i izlaznog računa")]
        public string TECAJ_TEXT
        {
            get
            {
                return _TECAJ_TEXT;
            }
            set
            {
                _TECAJ_TEXT = value;
                NotifyPropertyChanged("TECAJ_TEXT");
            }
        }

        [System.ComponentModel.DefaultValue("slovima : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka iznosa slovima na ispisu dokumenta")]
        public string IspisSlovimaTekst
        {
            get
            {
                return _IspisSlovimaTekst;
            }
            set
            {
                _IspisSlovimaTekst = value;
                NotifyPropertyChanged("IspisSlovimaTekst");
            }
        }

        [System.ComponentModel.DefaultValue("VAT : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka poreznog broja na inozemnoj ponudi")]
        public string IspisVATTekst
        {
            get
            {
                return _IspisVATTekst;
            }
            set
            {
                _IspisVATTekst = value;
                NotifyPropertyChanged("IspisVATTekst");
            }
        }

        [System.ComponentModel.DefaultValue("Dostavno vozilo :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka dostavnog vozila na ispisu otpremnice")]
        public string IspisDostavnoVoziloTekst
        {
            get
            {
                return _IspisDostavnoVoziloTekst;
            }
            set
            {
                _IspisDostavnoVoziloTekst = value;
                NotifyPropertyChanged("IspisDostavnoVoziloTekst");
            }
        }

        [System.ComponentModel.DefaultValue("Tel : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka telefona u zaglavlju ispisa")]
        public string IspisTelTekst
        {
            get
            {
                return _IspisTelTekst;
            }
            set
            {
                _IspisTelTekst = value;
                NotifyPropertyChanged("IspisTelTekst");
            }
        }

        [System.ComponentModel.DefaultValue("Mob : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka mobitela u zaglavlju ispisa")]
        public string IspisMobTekst
        {
            get
            {
                return _IspisMobTekst;
            }
            set
            {
                _IspisMobTekst = value;
                NotifyPropertyChanged("IspisMobTekst");
            }
        }

        /// <summary>
        /// IspisTelTekst and IspisTelefonFooterTekst are separate labels with different defaults,
        /// "Tel : " and "TEL:". Changing one leaves the other as it was, so both must be set to
        /// change every telephone label.
        /// </summary>
        [System.ComponentModel.DefaultValue("TEL:")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka telefona u podnozju PDF ispisa")]
        public string IspisTelefonFooterTekst
        {
            get
            {
                return _IspisTelefonFooterTekst;
            }
            set
            {
                _IspisTelefonFooterTekst = value;
                NotifyPropertyChanged("IspisTelefonFooterTekst");
            }
        }

        /// <summary>
        /// The same split applies to IspisMobTekst and this footer label, whose defaults are "Mob :
        /// " and "MOB: ". Each setter notifies only its own name.
        /// </summary>
        [System.ComponentModel.DefaultValue("MOB: ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Oznaka mobitela u podnozju PDF ispisa")]
        public string IspisMobitelFooterTekst
        {
            get
            {
                return _IspisMobitelFooterTekst;
            }
            set
            {
                _IspisMobitelFooterTekst = value;
                NotifyPropertyChanged("IspisMobitelFooterTekst");
            }
        }

        [System.ComponentModel.DefaultValue("IBAN : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred IBAN broja na ispisu inozemne ponude i izlaznog računa")]
        public string IBAN_TEXT
        {
            get
            {
                return _IBAN_TEXT;
            }
            set
            {
                _IBAN_TEXT = value;
                NotifyPropertyChanged("IBAN_TEXT");
            }
        }

        [System.ComponentModel.DefaultValue("SWIFT : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred SWIFT broja na ispisu inozemne ponude i izlaznog računa")]
        public string SWIFT_TEXT
        {
            get
            {
                return _SWIFT_TEXT;
            }
            set
            {
                _SWIFT_TEXT = value;
                NotifyPropertyChanged("SWIFT_TEXT");
            }
        }

        [System.ComponentModel.DefaultValue("OIB : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred OIB-a tvrtke na ispisu ponude, otpremnice i izlaznog računa")]
        public string OIB_TEXT
        {
            get
            {
                return _OIB_TEXT;
            }
            set
            {
                _OIB_TEXT = value;
                NotifyPropertyChanged("OIB_TEXT");
            }
        }

        [System.ComponentModel.DefaultValue("PDV ID : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred PDV ID (pdv referentni broj) na ispisu izlaznog računa")]
        public string PDV_ID
        {
            get
            {
                return _PDV_ID;
            }
            set
            {
                _PDV_ID = value;
                NotifyPropertyChanged("PDV_ID");
            }
        }

        /// <summary>
        /// This default ends with a space and no colon, "RAČUN br. ". Text appended directly to it
        /// stays separated by that space. BrojPonude below follows the same form with "PONUDA br.
        /// ".
        /// </summary>
        [System.ComponentModel.DefaultValue("RAČUN br. ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"RAČUN BR.\" na ispisu izlaznog računa")]
        public string BrojRacuna
        {
            get
            {
                return _BrojRacuna;
            }
            set
            {
                _BrojRacuna = value;
                NotifyPropertyChanged("BrojRacuna");
            }
        }

        [System.ComponentModel.DefaultValue("PONUDA br. ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"PONUDA BR.\" na ispisu ponude")]
        public string BrojPonude
        {
            get
            {
                return _BrojPonude;
            }
            set
            {
                _BrojPonude = value;
                NotifyPropertyChanged("BrojPonude");
            }
        }

        [System.ComponentModel.DefaultValue("Dev.rn. : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred broja deviznog računa na ispisu inozemne ponude i izlaznog računa")]
        public string DevizniRacun
        {
            get
            {
                return _DevizniRacun;
            }
            set
            {
                _DevizniRacun = value;
                NotifyPropertyChanged("DevizniRacun");
            }
        }

        [System.ComponentModel.DefaultValue("ž.r. ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"ž.r. \" ispred broja žiro računa")]
        public string ZiroRacun
        {
            get
            {
                return _ZiroRacun;
            }
            set
            {
                _ZiroRacun = value;
                NotifyPropertyChanged("ZiroRacun");
            }
        }

        [System.ComponentModel.DefaultValue("Robu predao :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Robu predao\" na ispisu otpremnice i izlaznog računa")]
        public string RobuPredao
        {
            get
            {
                return _RobuPredao;
            }
            set
            {
                // This setter and the ones that follow it in the Rijec category raise no change
                // notification, so a binding shows the new text only when it reads the property
                // again.
                _RobuPredao = value;
            }
        }

        [System.ComponentModel.DefaultValue("Robu preuzeo :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Robu preuzeo\" na ispisu otpremnice i izlaznog računa")]
        public string RobuPreuzeo
        {
            get
            {
                return _RobuPreuzeo;
            }
            set
            {
                _RobuPreuzeo = value;
            }
        }

        [System.ComponentModel.DefaultValue("UKUPNO ZA PLATITI :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"UKUPNO ZA PLATITI\" (ukupan iznos dokumenta) na ispisu ponude, otpremnice i izlaznog računa")]
        public string DokumentUkupno
        {
            get
            {
                return _DokumentUkupno;
            }
            set
            {
                _DokumentUkupno = value;
            }
        }

        [System.ComponentModel.DefaultValue("RABAT :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"RABAT\" (ukupan iznos rabata) na ispisu ponude, otpremnice i izlaznog računa")]
        public string RabatUkupno
        {
            get
            {
                return _RabatUkupno;
            }
            set
            {
                _RabatUkupno = value;
            }
        }

        [System.ComponentModel.DefaultValue("POPUST :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"POPUST\" (ukupan iznos popusta) na ispisu ponude, otpremnice i izlaznog računa")]
        public string PopustUkupno
        {
            get
            {
                return _PopustUkupno;
            }
            set
            {
                _PopustUkupno = value;
            }
        }

        [System.ComponentModel.DefaultValue("POREZ :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"POREZ\" (ukupan iznos poreza) na ispisu ponude, otpremnice i izlaznog računa")]
        public string PorezUkupno
        {
            get
            {
                return _PorezUkupno;
            }
            set
            {
                _PorezUkupno = value;
            }
        }

        [System.ComponentModel.DefaultValue("UKUPNO :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"UKUPNO\" (ukupan iznos prije poreza) na ispisu ponude, otpremnice i izlaznog računa")]
        public string IznosUkupno
        {
            get
            {
                return _IznosUkupno;
            }
            set
            {
                _IznosUkupno = value;
            }
        }

        /// <summary>
        /// The trailing spaces in this default and in DonosSaPrethodneStrane's are part of the
        /// stored text, and the getter returns them unchanged. A translation that leaves them out
        /// yields a shorter string.
        /// </summary>
        [System.ComponentModel.DefaultValue("Prijenos na sljedeću stranicu   ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Prijenos na sljedeću stranu\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string PrenosNaSljedecuStranu
        {
            get
            {
                return _PrenosNaSljedecuStranu;
            }
            set
            {
                _PrenosNaSljedecuStranu = value;
            }
        }

        [System.ComponentModel.DefaultValue("Donos sa prethodne stranice   ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Donos sa prethodne strane\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string DonosSaPrethodneStrane
        {
            get
            {
                return _DonosSaPrethodneStrane;
            }
            set
            {
                _DonosSaPrethodneStrane = value;
            }
        }

        [System.ComponentModel.DefaultValue("Stranica ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Stranica\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string Stranica
        {
            get
            {
                return _Stranica;
            }
            set
            {
                _Stranica = value;
            }
        }

        [System.ComponentModel.DefaultValue("Način plaćanja : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Način plaćanja\" na izlaznom računu")]
        public string NacinPlacanja
        {
            get
            {
                return _NacinPlacanja;
            }
            set
            {
                _NacinPlacanja = value;
            }
        }

        [System.ComponentModel.DefaultValue("STORNO")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst na ispisu ponude, otpremnice i izlaznog računa, ako je dokument storniran")]
        public string Storno
        {
            get
            {
                return _Storno;
            }
            set
            {
                _Storno = value;
            }
        }

        [System.ComponentModel.DefaultValue("Porez")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Porez\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string PorezKolona
        {
            get
            {
                return _PorezKolona;
            }
            set
            {
                _PorezKolona = value;
            }
        }

        [System.ComponentModel.DefaultValue("Porez iznos")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Porez iznos\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string PorezIznosKolona
        {
            get
            {
                return _PorezIznosKolona;
            }
            set
            {
                _PorezIznosKolona = value;
            }
        }

        [System.ComponentModel.DefaultValue("Porez")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Porez + Iznos\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string PorezPlusIznosKolona
        {
            get
            {
                return _PorezPlusIznosKolona;
            }
            set
            {
                _PorezPlusIznosKolona = value;
            }
        }

        /// <summary>
        /// Iznos holds a column text, while IznosIznos just below is a separate total label with
        /// the default "IZNOS :". Setting one does not affect the other.
        /// </summary>
        [System.ComponentModel.DefaultValue("Iznos")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Iznos\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string Iznos
        {
            get
            {
                return _Iznos;
            }
            set
            {
                _Iznos = value;
            }
        }

        [System.ComponentModel.DefaultValue("IZNOS :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"IZNOS\" (ukupan iznos dokumenta bez oduzetog rabata) na ispisu ponude, otpremnice i izlaznog računa")]
        public string IznosIznos
        {
            get
            {
                return _IznosIznos;
            }
            set
            {
                _IznosIznos = value;
            }
        }

        [System.ComponentModel.DefaultValue("Nab.cijena")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Nabavna cijena\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string NabavnaCijena
        {
            get
            {
                return _NabavnaCijena;
            }
            set
            {
                _NabavnaCijena = value;
            }
        }

        [System.ComponentModel.DefaultValue("Cij.-Rab.")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Cijena - Rabat\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string CijenaMinusRabat
        {
            get
            {
                return _CijenaMinusRabat;
            }
            set
            {
                _CijenaMinusRabat = value;
            }
        }

        [System.ComponentModel.DefaultValue("Rabat")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Rabat (kn)\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string RabatIznos
        {
            get
            {
                return _RabatIznos;
            }
            set
            {
                _RabatIznos = value;
            }
        }

        [System.ComponentModel.DefaultValue("Rabat (%)")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Rabat (%)\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string RabatPosto
        {
            get
            {
                return _RabatPosto;
            }
            set
            {
                _RabatPosto = value;
            }
        }

        [System.ComponentModel.DefaultValue("Popust")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Popust (kn)\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string PopustIznos
        {
            get
            {
                return _PopustIznos;
            }
            set
            {
                _PopustIznos = value;
            }
        }

        [System.ComponentModel.DefaultValue("Popust (%)")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Popust (%)\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string PopustPosto
        {
            get
            {
                return _PopustPosto;
            }
            set
            {
                _PopustPosto = value;
            }
        }

        [System.ComponentModel.DefaultValue("Cijena")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Cijena\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string Cijena
        {
            get
            {
                return _Cijena;
            }
            set
            {
                _Cijena = value;
            }
        }

        [System.ComponentModel.DefaultValue("Količina")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Količina\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string Kolicina
        {
            get
            {
                return _Kolicina;
            }
            set
            {
                _Kolicina = value;
            }
        }

        [System.ComponentModel.DefaultValue("Mjera")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Mjerna jedinica\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string MjernaJedinica
        {
            get
            {
                return _MjernaJedinica;
            }
            set
            {
                _MjernaJedinica = value;
            }
        }

        [System.ComponentModel.DefaultValue("Kat.br.")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Kataloški broj\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string KataloskiBroj
        {
            get
            {
                return _KataloskiBroj;
            }
            set
            {
                _KataloskiBroj = value;
            }
        }

        [System.ComponentModel.DefaultValue("Naziv artikla / usluge")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Naziv artikla\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string NazivArtikla
        {
            get
            {
                return _NazivArtikla;
            }
            set
            {
                _NazivArtikla = value;
            }
        }

        [System.ComponentModel.DefaultValue("Šifra")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Šifra\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string Sifra
        {
            get
            {
                return _Sifra;
            }
            set
            {
                _Sifra = value;
            }
        }

        [System.ComponentModel.DefaultValue("Rbr.")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst kolone \"Redni broj\" na ispisu ponude, otpremnice i izlaznog računa")]
        public string Rbr
        {
            get
            {
                return _Rbr;
            }
            set
            {
                _Rbr = value;
            }
        }

        [System.ComponentModel.DefaultValue("MB : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst ispred matičnog broja tvrtke na ispisu ponude, otpremnice i izlaznog računa")]
        public string MB
        {
            get
            {
                return _MB;
            }
            set
            {
                _MB = value;
            }
        }

        [System.ComponentModel.DefaultValue("Datum isporuke :")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Datum isporuke\" na izlaznom računu")]
        public string DatumIsporuke
        {
            get
            {
                return _DatumIsporuke;
            }
            set
            {
                _DatumIsporuke = value;
            }
        }

        [System.ComponentModel.DefaultValue("Valuta plaćanja : ")]
        [System.ComponentModel.Category("Rijec")]
        [System.ComponentModel.Description("Tekst \"Valuta plaćanja\" na izlaznom računu")]
        public string ValutaPlacanja
        {
            get
            {
                return _ValutaPlacanja;
            }
            set
            {
                _ValutaPlacanja = value;
            }
        }

        /// <summary>
        /// The Sucelje texts are interface labels. Each setter notifies under the property's own
        /// name so bound controls refresh.
        /// </summary>
        [System.ComponentModel.Category("Sucelje")]
        public string Global_Adresa
        {
            get
            {
                return _Global_Adresa;
            }
            set
            {
                _Global_Adresa = value;
                NotifyPropertyChanged("Global_Adresa");
                // Global_Adresa_Dvotocka is derived from this value, so it is notified as well.
                // Without that, labels bound to it would keep showing the old text.
                NotifyPropertyChanged("Global_Adresa_Dvotocka");
            }
        }

        /// <summary>
        /// When _Global_Adresa is null, C# string concatenation treats it as empty, so this
        /// property returns " :" until Global_Adresa is set.
        /// </summary>
        [System.ComponentModel.Category("Sucelje")]
        public string Global_Adresa_Dvotocka
        {
            get
            {
                // This is built on every read, never stored. For example, "Adresa" gives "Adresa
                // :". It follows Global_Adresa, and its setter has no effect on the result.
                return _Global_Adresa + " :";
            }
            // The assigned value is discarded. To change this text, set Global_Adresa, whose
            // setter also announces this property.
            set
            {
            }
        }

        /// <summary>
        /// Global_Artikli has no Category attribute, unlike Global_Adresa, so a property grid lists
        /// it under its default category rather than Sucelje. Global_Cijena, KolicinaPoruka,
        /// Global_CistiSve and Global_Banka are in the same position.
        /// </summary>
        public string Global_Artikli
        {
            get
            {
                return _Global_Artikli;
            }
            set
            {
                _Global_Artikli = value;
                NotifyPropertyChanged("Global_Artikli");
            }
        }

        public string Global_Cijena
        {
            get
            {
                return _Global_Cijena;
            }
            set
            {
                _Global_Cijena = value;
                NotifyPropertyChanged("Global_Cijena");
            }
        }

        public string KolicinaPoruka
        {
            get
            {
                return _KolicinaPoruka;
            }
            set
            {
                _KolicinaPoruka = value;
                NotifyPropertyChanged("KolicinaPoruka");
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_Cisti
        {
            get
            {
                return _Global_Cisti;
            }
            set
            {
                // Global_Cisti and Global_CistiSve are separate fields, and each setter announces
                // only its own name. Changing one caption leaves bindings to the other untouched,
                // and Global_Brisi and Global_BrisiSve work the same way.
                _Global_Cisti = value;
                NotifyPropertyChanged("Global_Cisti");
            }
        }

        public string Global_CistiSve
        {
            get
            {
                return _Global_CistiSve;
            }
            set
            {
                _Global_CistiSve = value;
                NotifyPropertyChanged("Global_CistiSve");
            }
        }

        public string Global_Banka
        {
            get
            {
                return _Global_Banka;
            }
            set
            {
                _Global_Banka = value;
                NotifyPropertyChanged("Global_Banka");
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_Brisi
        {
            get
            {
                return _Global_Brisi;
            }
            set
            {
                _Global_Brisi = value;
                NotifyPropertyChanged("Global_Brisi");
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_BrisiSve
        {
            get
            {
                return _Global_BrisiSve;
            }
            set
            {
                _Global_BrisiSve = value;
                NotifyPropertyChanged("Global_BrisiSve");
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_Broj
        {
            get
            {
                return _Global_Broj;
            }
            set
            {
                _Global_Broj = value;
                NotifyPropertyChanged("Global_Broj");
                // Global_Broj_Dvotocka is derived from this value, so it is notified too, or its
                // bound labels would go stale.
                NotifyPropertyChanged("Global_Broj_Dvotocka");
            }
        }

        /// <summary>
        /// Built the same way as Global_Adresa_Dvotocka, so a null _Global_Broj also yields " :".
        /// </summary>
        [System.ComponentModel.Category("Sucelje")]
        public string Global_Broj_Dvotocka
        {
            get
            {
                // This is built on every read. For example, "Broj" gives "Broj :". It always
                // reflects Global_Broj.
                return _Global_Broj + " :";
            }
            // Assignments are discarded here as well. Only Global_Broj changes this text, and its
            // setter raises the notification for it.
            set
            {
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_btnBrisiOznacene
        {
            get
            {
                return _Global_btnBrisiOznacene;
            }
            set
            {
                // Each btn caption setter announces only its own name. No other property here is
                // computed from these texts, so no second notification is needed.
                _Global_btnBrisiOznacene = value;
                NotifyPropertyChanged("Global_btnBrisiOznacene");
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_btnIspis
        {
            get
            {
                return _Global_btnIspis;
            }
            set
            {
                _Global_btnIspis = value;
                NotifyPropertyChanged("Global_btnIspis");
            }
        }

        [System.ComponentModel.Category("Sucelje")]
        public string Global_btnPregledIspisa
        {
            get
            {
                return _Global_btnPregledIspisa;
            }
            set
            {
                _Global_btnPregledIspisa = value;
                NotifyPropertyChanged("Global_btnPregledIspisa");
            }
        }
    }
}
