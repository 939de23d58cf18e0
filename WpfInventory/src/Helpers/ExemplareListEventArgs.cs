/*
 * Routed event data carrying a list of Exemplar objects. The second constructor also sets a
 * Lernmittel; with the first constructor, aktuellesLernmittel stays null.
 */
using Entities;
using System.Collections.Generic;
using System.Windows;

namespace WpfInventory.Helpers
{
    public class ExemplareListEventArgs : RoutedEventArgs
    {
        public ExemplareListEventArgs(List<Exemplar> list)
        {
            this.ListExemplare = list;
        }

        public ExemplareListEventArgs(List<Exemplar> list, Lernmittel lm)
        {
            this.ListExemplare = list;
            this.aktuellesLernmittel = lm;
        }
        public List<Exemplar> ListExemplare { get; set; } 

        public Lernmittel aktuellesLernmittel { get; set; }
    }
}
