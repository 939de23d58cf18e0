/*
 * Holds a Betrieb's id, name and address parts. The four address getters turn a stored null into
 * an empty string, so callers can concatenate or compare them without null checks. Id and
 * Bezeichnung get no such treatment.
 */
namespace Entities
{
    public class Betrieb
    {
        private string _Strasse;
        private string _HausNr;
        private string _PLZ;
        private string _Ort;

        public int Id { get; set; }
        public string Bezeichnung { get; set; }

        public string Strasse
        {
            get
            {
                // Null is stored as given and only swapped for "" on read, so the field itself can
                // still be null. HausNr, PLZ and Ort below follow the same pattern.
                if (_Strasse != null)
                {
                    return _Strasse;
                }
                return "";

            }
            set
            {
                _Strasse = value;
            }
        }
        public string HausNr
        {
            get
            {
                if (_HausNr != null)
                {
                    return _HausNr;
                }
                return "";
            }
            set
            {
                _HausNr = value;
            }
        }

        public string PLZ
        {
            get
            {
                if (_PLZ != null)
                {
                    return _PLZ;
                }
                return "";

            }
            set
            {
                _PLZ = value;
            }
        }

        public string Ort
        {
            get
            {
                if (_Ort != null)
                {
                    return _Ort;
                }
                return "";


            }
            set
            {
                _Ort = value;
            }
        }
    }
}
