using System;
using System.Globalization;

namespace Fiskalizacija.PopratneFunkcije
{
    /// <summary>
    /// Date formats of the CIS messages: dates as dd.MM.yyyy, date and time as dd.MM.yyyyTHH:mm:ss.
    /// </summary>
    public static class Razno
    {
        public static string FormatirajDatum(DateTime datum)
        {
            return datum.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Current local time, the format RacunType.DatVrijeme uses too.
        /// </summary>
        public static string DohvatiFormatiranoTrenutnoDatumVrijeme()
        {
            return DateTime.Now.ToString("dd.MM.yyyy'T'HH:mm:ss", CultureInfo.InvariantCulture);
        }
    }
}
