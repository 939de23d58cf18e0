using System;

namespace InventoryBibliothek
{
    /// <summary>
    /// Current value of a copy: its price written off in equal parts over abschLaufzeitJahre
    /// full years from the purchase date. Set once at start from the options.
    /// </summary>
    public static class ExemplarAbschreibung
    {
        private static int _laufzeitJahre = 6;
        private static bool _verwenden;

        public static void Initialize(int laufzeitJahre, bool linear, bool abschreibungVerwenden)
        {
            _laufzeitJahre = laufzeitJahre;
            _verwenden = abschreibungVerwenden;
        }

        /// <summary>
        /// Without depreciation in use, without a date or a term, the price is returned as given.
        /// An unreadable price gives "0". Example: 24,00 bought 3 full years ago over 6 years gives
        /// "12,00"; after 6 years or more "0,00".
        /// </summary>
        public static string GetAbschreibewertStr(DateTime? beschaffungsDatum, string preis)
        {
            if (!_verwenden || beschaffungsDatum == null || _laufzeitJahre <= 0)
                return preis;
            double wert;
            try { wert = helpers.convertPreisToDouble(preis); }
            catch (FormatException) { return "0"; }
            int jahre = VolleJahre(beschaffungsDatum.Value, DateTime.Now);
            double rest = jahre >= _laufzeitJahre ? 0 : wert * (_laufzeitJahre - jahre) / _laufzeitJahre;
            return rest.ToString("0.00", helpers.deDE);
        }

        private static int VolleJahre(DateTime von, DateTime bis)
        {
            int jahre = bis.Year - von.Year;
            if (bis < von.AddYears(jahre)) jahre--;
            return Math.Max(0, jahre);
        }
    }
}
