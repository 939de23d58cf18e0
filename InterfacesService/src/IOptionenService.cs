/*
 * Declares loading and saving the options object, plus saving the int Rechnungsnummer alone.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IOptionenService
    {
        void SaveOptionen(InventoryBibliothek.OptionenObj tmp);
        InventoryBibliothek.OptionenObj GetOptionen();
        void SaveOptionenRNGNr(int Rechnungsnummer);
    }
}
