/*
 * Turns a scanned barcode string into the matching inventory object (InvBase), or null.
 * execInterpretScannerValue clears the _returnValue field and calls CheckLength, which normalises
 * the length and does the lookups, and the field carries the result back. Ten-character values are
 * tried as Lernmittel ids; eleven-character values are routed by their first letter to the data,
 * package, group or place services.
 */
using InventoryBibliothek;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class InterpretScannerValue : IInterpretScannerValue
    {
        private IDataService _service;
        private IPaketeService _paketService;
        private IGruppenService _gruppeService;
        private IOrteService _orteService;
        /// <summary>
        /// Holds the lookup result between CheckLength and execInterpretScannerValue; it is reset
        /// to null on each call, so a value that matches nothing returns null.
        /// </summary>
        InvBase _returnValue;
       
        public InterpretScannerValue(IDataService service, IPaketeService paketService, IGruppenService gruppeService, IOrteService u_orteService)
        {
            _orteService = u_orteService;
            _gruppeService = gruppeService;
            _paketService = paketService;
            _service = service;
        }

        public InvBase execInterpretScannerValue(string ScannerValue)
        {
                _returnValue = null;                CheckLength(ScannerValue);                return _returnValue;        }

        private void CheckLength(string ScannerValue)
        {            double twStatusId = 0;
            // Short values are padded. A numeric one gets leading zeros up to ten characters
            // ('123' becomes '0000000123'); any other gets zeros after its first character up to
            // eleven ('S45' becomes 'S0000000045'). A one-character non-numeric value or an empty
            // string stays as it is and matches nothing.
            if (ScannerValue.Length < 10)
            {
                if (double.TryParse(ScannerValue, out twStatusId))
                {
                    for (; ScannerValue.Length < 10;)
                    {
                        ScannerValue = ScannerValue.Insert(0, "0");                    }
                }
                else
                {
                    while (ScannerValue.Length < 11 && ScannerValue.Length > 1)
                    {
                        ScannerValue = ScannerValue.Insert(1, "0");
                    }
                }
            }            if (ScannerValue.Length == 10)
            {
                // A ten-character value is first tried as a Lernmittel id; if none is found, an
                // 'S' is prefixed so the eleven-character branch below looks it up as a pupil.
                _returnValue = _service.GetLernmittelById(ScannerValue);                if (_returnValue == null)
                {
                    ScannerValue = "S" + ScannerValue;
                }            }            twStatusId = 0;
            // Values of any other length, e.g. twelve characters, match nothing. The prefix test
            // ignores case, but the remainder passed on keeps its original text.
            if (ScannerValue.Length == 11)
            {
                if (ScannerValue.ToUpper().StartsWith("B"))
                {
                    string Scannervalue2 = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out twStatusId))
                    {
                        _returnValue = _service.GetExemplarById(Scannervalue2);
                    }
                }
                if (ScannerValue.ToUpper().StartsWith("S"))
                {
                    if (double.TryParse(ScannerValue.Remove(0, 1), out twStatusId))
                    {
                        // The pupil id passes through double, so leading zeros are dropped:
                        // 'S0000000045' is looked up as '45', first by id and then by Ausweis.
                        _returnValue = _service.GetSchuelerById(twStatusId.ToString());
                        if (_returnValue == null)
                        {
                            _returnValue = _service.GetSchuelerByIdAusweis(twStatusId.ToString());
                        }
                    }
                }
                if (ScannerValue.ToUpper().StartsWith("L"))
                {
                    // Teacher ids are not checked for being numeric, and they keep their leading
                    // zeros.
                    _returnValue = _service.GetLehrerById(ScannerValue.Remove(0, 1));
                }
                if (ScannerValue.ToUpper().StartsWith("P"))
                {
                    string Scannervalue2 = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out twStatusId))
                    {
                        _returnValue = _paketService.GetPaketByID(Scannervalue2);
                    }
                }
                if (ScannerValue.ToUpper().StartsWith("K"))
                {
                    string Scannervalue2 = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out twStatusId))
                    {
                        _returnValue = _gruppeService.GetKlasseById(Scannervalue2);
                    }
                }
                if (ScannerValue.ToUpper().StartsWith("G"))
                {
                    string Scannervalue2 = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out twStatusId))
                    {
                        _returnValue = _gruppeService.GetGruppeById(Scannervalue2);
                    }
                }
                if (ScannerValue.ToUpper().StartsWith("O"))
                {
                    if (double.TryParse(ScannerValue.Remove(0, 1), out twStatusId))
                    {
                        // Places are looked up by the parsed number itself rather than by a
                        // string.
                        _returnValue = _orteService.GetOrteById(twStatusId);
                    }
                }
            }        }
    }
}
