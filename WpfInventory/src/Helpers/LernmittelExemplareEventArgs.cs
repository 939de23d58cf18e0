/*
 * Event data about a Lernmittel, an Exemplar, a count and a flag. The constructors set at most
 * aktuellesExemplar, so the other properties keep null, 0 or false until a sender assigns them.
 */
using Entities;
using System;

namespace WpfInventory.Helpers
{
    public class LernmittelExemplareEventArgs : EventArgs
    {

        public LernmittelExemplareEventArgs()
        {
        }

        public LernmittelExemplareEventArgs(Exemplar u_aktuellesExemplar)
        {
            aktuellesExemplar = u_aktuellesExemplar;
        }


        public Lernmittel aktuellesLernmittel { get; set; }

        public Exemplar aktuellesExemplar { get; set; }

        public int vorhandeneAnzahl { get; set; }

        public bool loeschenOderHinzufuegen { get; set; }


    }
}
