/*
 * A MetaKlasse with an optional active date range and a Lehrer as its teacher; both dates are
 * nullable and start null.
 */
using System;
using System.Data.Entity.Core.Objects.DataClasses;

namespace Entities
{
    public class Klasse : MetaKlasse
    {
        public Klasse()
        {
            
        }


        public DateTime? aktiv_von { get; set; }
        public DateTime? aktiv_bis { get; set; }

        public Lehrer Klassenlehrer { get; set; }
    }
}
