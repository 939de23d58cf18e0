using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Turns a scanned string into a copy, title, student, teacher, package, class, group or room,
    /// or null if nothing matches.
    /// </summary>
    public class InterpretScannerValueEF : IInterpretScannerValue
    {
        IPersonenService _servicePerson;
        IPaketeService _servicePaket;
        IGruppenService _serviceGruppen;
        IOrteService _serviceOrte;


        InvBase _returnValue = null;
        readonly ILernmittelService _lmService;

        public InterpretScannerValueEF(ILernmittelService lmser, IPersonenService service, IPaketeService paketService, IGruppenService gruppeService, IOrteService u_serviceOrte)
        {
            _lmService = lmser;
            _serviceOrte = u_serviceOrte;
            _serviceGruppen = gruppeService;
            _servicePaket = paketService;
            _servicePerson = service;
        }

        public InvBase execInterpretScannerValue(string ScannerValue)
        {
            // Reset so that a result from an earlier scan never carries over into this one.
            _returnValue = null;

            // The length rules run first. The broad lookup in CheckDirectId only runs when they
            // found nothing.
            CheckLength(ScannerValue);

            //direkt die Id?
            if (_returnValue is null)
                CheckDirectId(ScannerValue);


            return _returnValue;
        }

        /// <summary>
        /// Only lengths 8 to 11 are handled here. Any other length leaves the result null.
        /// </summary>
        private void CheckLength(string ScannerValue)
        {
            //die neue Exemplarsnummer
            if (ScannerValue.Length > 7 && ScannerValue.Length < 10)
            {
                // Lengths 8 and 9 are read as copy numbers.
                _returnValue = _lmService.GetExemplarById(ScannerValue);
            }


            //Die Lernmittel ID aus dem Arbeitsauftrag vor der Erweiterung um die Exemplar Nr.
            //hier kommt wohl die Buchid inkl. Exemplar
            if (ScannerValue.Length == 10)
            {
                // A 10-character value is tried as a title id first, then as a copy id.
                _returnValue = _lmService.GetLernmittelById(ScannerValue);
                if(_returnValue is null)
                {
                    Exemplar u_exi = (_lmService.GetExemplarById(ScannerValue));
                    if(u_exi != null)
                        _returnValue = u_exi;
                }
            }


            double val = 0;
            // An 11-character value is a one-letter prefix plus a 10-character id. The prefix, in
            // either case, picks the kind of object.
            if (ScannerValue.Length == 11)
            {
                //eine gutmachende B soll ausgeschlossen werden
                if (ScannerValue.StartsWith("B") || ScannerValue.StartsWith("b"))
                {
                    var tmpval = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out val))
                    {
                        _returnValue = _lmService.GetExemplarById(tmpval);
                    }
                    else
                    {
                        _returnValue = _lmService.GetExemplarById(tmpval);
                    }
                }

                //eine gutmachende S soll ausgeschlossen werden
                if (ScannerValue.ToUpper().StartsWith("S"))
                {
                    var tmpval = ScannerValue.Remove(0, 1);
                    //Barcodescanner erzeugt bei Schülern nur die Interne ID und nicht den AusweisID von Lehrern?
                    if (double.TryParse(tmpval, out val))
                    {
                        // A numeric student id goes through double and back to string, so leading
                        // zeros are dropped: "S0000012345" looks up "12345".
                        _returnValue = _servicePerson.GetSchuelerById((val).ToString());
                        if (_returnValue == null)
                        {
                            //dann probiere noch den Ausweis
                            _returnValue = _servicePerson.GetSchuelerByIdAusweis((val).ToString()); ;
                        }
                    }
                    else
                    {
                        _returnValue = _servicePerson.GetSchuelerById(tmpval);
                        if (_returnValue == null)
                        {
                            _returnValue = _servicePerson.GetSchuelerByIdAusweis(tmpval);
                        }
                    }
                }

                //eine gutmachende L soll ausgeschlossen werden
                if (ScannerValue.ToUpper().StartsWith("L") && double.TryParse(ScannerValue.Remove(0, 1), out val))
                {
                    // Teacher ids are only looked up when the rest is numeric, and they also lose
                    // their leading zeros.
                    _returnValue = _servicePerson.GetLehrerById((val).ToString());
                }

                //eine gutmachende P soll ausgeschlossen werden
                if (ScannerValue.ToUpper().StartsWith("P"))
                {
                    var tmpval = ScannerValue.Remove(0, 1);
                    // The package id is tried as scanned first, then with leading characters
                    // stripped by RemoveNulls.
                    Paket pk = _servicePaket.GetPaketByID(tmpval);
                    //ist das mit nulls überhaupt ein Barcode vom Scanner oder ein Input, 
                    //da auch die Paket Ids ( P indi ..) eine Null an 2 Stelle haben
                    if (pk is null)
                    {
                        //sonst versuche die erste 0 nach der P zu entfernen
                        tmpval = RemoveNulls(tmpval);
                        pk = _servicePaket.GetPaketByID(tmpval);
                    }
                    _returnValue = pk;
                }


                //eine gutmachende K soll ausgeschlossen werden
                if (ScannerValue.ToUpper().StartsWith("K"))
                {
                    var tmpval = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out val))
                    {
                        _returnValue = _servicePerson.GetKlassebyId(tmpval);
                    }
                }

                //eine gutmachende G soll ausgeschlossen werden
                if (ScannerValue.ToUpper().StartsWith("G"))
                {
                    var tmpval = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out val))
                    {
                        _returnValue = _serviceGruppen.GetGruppeById(tmpval);
                    }
                }

                // eine gutmachende O soll ausgeschlossen werden
                if (ScannerValue.ToUpper().StartsWith("O"))
                {
                    string tmpval = ScannerValue.Remove(0, 1);
                    if (double.TryParse(ScannerValue.Remove(0, 1), out val))
                    {
                        // Rooms are looked up by the numeric value, not by the string.
                        _returnValue = _serviceOrte.GetOrteById(val);
                    }
                }

            }
        }

        /// <summary>
        /// Das Objekt wird über die Id ermittelt z.B. für Lehrer, wenn die internen Lehrer angezeigt werden oder für alle Aktiven
        /// </summary>
        /// <param name="ScannerValue"></param>
        private void CheckDirectId(string ScannerValue)
        {
            // Tries each lookup in turn and keeps the first hit. This order decides which kind
            // wins when the same id exists in several tables.
            if (_returnValue is null)
            {
                //direkt ohne Nullen versuchen

                //gibt es ein exakt gleiches Exemplar
                _returnValue = _lmService.GetExemplarById(ScannerValue);
                //Prüfe die Buchid?
                if (_returnValue is null)
                    _returnValue = _lmService.GetLernmittelById(ScannerValue);
                //gibt es einen Schüler
                if (_returnValue is null)
                    _returnValue = _servicePerson.GetSchuelerById(ScannerValue);
                //gibt es einen Schüler
                if (_returnValue is null)
                    _returnValue = _servicePerson.GetSchuelerByIdAusweis(ScannerValue);
                //gibt es einen Lehrer von extern?
                if (_returnValue is null)
                    _returnValue = _servicePerson.GetLehrerById(ScannerValue);
                //gibt es einen Lehrer Schule?
                if (_returnValue is null)
                    _returnValue = _servicePerson.GetPersonById(ScannerValue, PersonArt.Vollzeitpersonal);
                //gibt es ein Paket
                if (_returnValue is null)
                    _returnValue = _servicePaket.GetPaketByID(ScannerValue);
                if (_returnValue is null)
                {
                    // The ISBN is only fetched after its existence check succeeds.
                    if (_lmService.CheckLMexistsISBN(ScannerValue))
                    {
                        _returnValue = _lmService.GetLernmittelByISBN(ScannerValue);
                    }
                }
            }
        }


        /// <summary>
        /// Strips leading characters until the rest parses as an int: "X12" becomes "12". A value
        /// that never parses shrinks until nothing is left.
        /// </summary>
        private string RemoveNulls(string val)
        {
            var val2 = 0;
            while (val.Length > 0 && !int.TryParse(val, out val2))
            {
                //Erste Ziffer abschneiden
                val = val.Remove(0, 1);
            }
            return val;
        }

        private static string AddNulls(string ScannerValue)
        {
            //Nullen in der Mitte. .
            bool isnumeric = double.TryParse(ScannerValue, out _);
            if (isnumeric)
            {
                while (ScannerValue.Length < 10)
                {
                    ScannerValue = ScannerValue.Insert(0, ((char)48).ToString());
                }
            }
            else
            {
                while (ScannerValue.Length < 11 && ScannerValue.Length > 1)
                {
                    //Erste Ziffer hinter dem ersten Zeichen
                    ScannerValue = ScannerValue.Insert(1, ((char)48).ToString());
                }
            }
            return ScannerValue;
        }

    }
}
