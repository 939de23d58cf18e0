/*
 * Event data pairing a MetaKlasse with a Person. Both are set by the constructor, and any handler
 * can overwrite them through the public setters.
 */
using Entities;
using System;

namespace WpfInventory.Helpers
{
    class GruppePersonEventArgs : EventArgs
    {

        public GruppePersonEventArgs(MetaKlasse _aktKlaGrup, Person _aktPerson)
        {
            aktKlaGrup = _aktKlaGrup;
            aktPerson = _aktPerson;
        }

        public Person aktPerson { get; set; }

        public MetaKlasse aktKlaGrup { get; set; }

    }
}
