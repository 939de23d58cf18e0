/*
 * Holds a subject with a string id and a name whose whitespace is trimmed on both write and read.
 */
using System;

namespace Entities
{
    public class Fach
    {
        public Fach()
        {
            // Starts the name as empty, so the getter returns "" for a new instance.
            _bezeichnung = string.Empty;
        }

        public string Id { get; set; }

        string _bezeichnung;
        public string Bezeichnung
        {
            get
            {
                if (_bezeichnung == null)
                {
                    return string.Empty;
                }
               return  _bezeichnung.Trim();
                
            }
            set
            {
                // A null assignment is ignored and the previous name is kept.
                if (value != null)
                {
                    _bezeichnung = value.Trim();
                }
            }
        }
    }
}
