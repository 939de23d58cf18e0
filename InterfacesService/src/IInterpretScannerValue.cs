/*
 * Turns a raw scanner string into an object of the base type InvBase.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IInterpretScannerValue
    {
        InventoryBibliothek.InvBase execInterpretScannerValue(string ScannerValue);
    }
}
