/*
 * Routed event data carrying a list of LernmittelKlaSch items. The list reference is stored as
 * given.
 */
using Entities;
using System.Collections.Generic;
using System.Windows;

namespace WpfInventory.Helpers
{
    public class LernmittelListEventArgs : RoutedEventArgs
    {
        public LernmittelListEventArgs(List<LernmittelKlaSch> list)
        {
            this.ListLernmittel = list;
        }

        public List<LernmittelKlaSch> ListLernmittel { get; set; }
    }
}
