/*
 * Prints lists (Drucklisten) and label layouts for people, classes, teaching materials and their
 * copies. PrintDrucklistePre can first load the stored layout bytes for one exact version.
 * PrintDruckliste then records the object being printed and works out the current person, gets the
 * one shared LLPrintExecutor, and switches on the list's Id to a per-list routine. The helpers
 * fill DataRows with school details from _optionen and person details from _aktuellePerson, work
 * out written-down prices, and read layouts and thumbnails from BU_Druckliste through fallback
 * queries. _aktuellesObj, _aktuellePerson and tmpKlasse persist between calls, so each print
 * depends on what earlier calls set.
 */
using Business;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        /// <summary>
        /// Injected services, assigned once in the constructor and never replaced, because the
        /// fields are readonly.
        /// </summary>
        private readonly IInfoMsgRepository _serviceMSGRepo;
        private readonly ConfigurationDatabase _configurationDatabase;
        private readonly ILernmittelService _serviceLernmittel;
        private readonly IPictureProvider _servicePictureProvider;
        private readonly IPersonenService _servicePersonen;
        private readonly IPaketeService _servicePakete;
        private readonly IMahnService _serviceMahn;
        private readonly IDialogService _serviceDialog;
        private readonly IConfigurationService _serviceConfig;
        private readonly IOrteService _serviceOrte;
        private readonly IDokumentenService _serviceDokumente;
        private readonly IOptionenService _serviceOptionen;
        /// <summary>
        /// Null until the first CreatePrintExecutor call, and the same instance after that.
        /// </summary>
        public LLPrintExecutor aktuellerPrintExecutor { get { return _aktuellerPrintExecutor; } }
        private LLPrintExecutor _aktuellerPrintExecutor;
        public string AktuellesSchuljahr { get => _aktuellesSchuljahr; set => _aktuellesSchuljahr = value; }

        private string _aktuellesSchuljahr;

        /// <summary>
        /// Static logger shared by every instance. It records exceptions that are only logged and
        /// not shown to the user.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(PrintServiceEF));

        /// <summary>
        /// Stores each dependency as given, without checks. A null argument shows up only when a
        /// print path first uses that service.
        /// </summary>
        public PrintServiceEF(ConfigurationDatabase configurationDatabase, IPaketeService servicePakete,
            IOrteService oS, IInfoMsgRepository imr, ILernmittelService ls, IPictureProvider ipp,
            IConfigurationService sc, IPersonenService servicePersonen, IMahnService serMahn,
            IDialogService u_serviceDialog, IDokumentenService ds, IOptionenService ios)
        {
            _serviceDokumente = ds;
            _serviceDialog = u_serviceDialog;
            _serviceMahn = serMahn;
            _servicePakete = servicePakete;
            _servicePersonen = servicePersonen;
            _configurationDatabase = configurationDatabase;
            _serviceMSGRepo = imr;
            _serviceLernmittel = ls;
            _servicePictureProvider = ipp;
            _serviceConfig = sc;
            _serviceOrte = oS;
            _serviceOptionen = ios;
        }

        /// <summary>
        /// The row helpers read these options directly. The executor gets them only at the next
        /// CreatePrintExecutor call, so an executor that already exists keeps the old options until
        /// then.
        /// </summary>
        public void SetOptionen(InventoryBibliothek.OptionenObj opt)
        {
            _optionen = opt;
        }

        /// <summary>
        /// Reuses one executor per service instance, so the SaveEditedPrintVorlage handler is
        /// attached only once. Each call still copies the current _aktuellePerson and options onto
        /// it, because they can change between calls.
        /// </summary>
        private LLPrintExecutor CreatePrintExecutor()
        {
            if (aktuellerPrintExecutor != null)
            {
                aktuellerPrintExecutor._aktuellePerson = _aktuellePerson;
                aktuellerPrintExecutor._optionen = _optionen;
                return aktuellerPrintExecutor;
            }
            // Only the message repository, configuration service and document service are passed
            // in. The person and options are copied on afterwards, as in the reuse branch above.
            _aktuellerPrintExecutor = new LLPrintExecutor(_serviceMSGRepo, _serviceConfig, this._serviceDokumente);
            aktuellerPrintExecutor._aktuellePerson = _aktuellePerson;
            aktuellerPrintExecutor._optionen = _optionen;
            // When a layout is saved from the executor, the sender is passed on to
            // _serviceConfig.CreateDrucklistenData as a DrucklistenVorschau.
            aktuellerPrintExecutor.SaveEditedPrintVorlage += eveSaveEditedPrintVorlage;

            return aktuellerPrintExecutor;
        }

        /// <summary>
        /// Loads the stored layout for the exact version requested, then prints through
        /// PrintDruckliste and returns its result.
        /// </summary>
        public bool PrintDrucklistePre(DrucklistenVorschau tmpDL, InvBase pers,MetaKlasse mk)
        {
            // A null list goes straight on, so PrintDruckliste gives the "please choose a list"
            // warning instead of the query failing.
            if (tmpDL == null) return PrintDruckliste(tmpDL, pers, mk);
            using (var c = new ModelDBInventory())
            {
                // Matches the file name without regard to case, needs the ListnLabel description,
                // and needs the exact version. The aktiv flag is not checked here, unlike the
                // lookup by name and version further down.
                var res = c.BU_Druckliste.Where(s => s.filename.ToLower() == tmpDL.FileName.ToLower() && s.beschreibung == "ListnLabel" && s.version == tmpDL.version).FirstOrDefault();
                if (res != null)
                {
                    // Only a match replaces the bytes. With no match, whatever Druckliste tmpDL
                    // already carries is printed.
                    tmpDL.Druckliste = res?.fileobj;
                }
            }

            return PrintDruckliste(tmpDL, pers, mk);
        }

        /// <summary>
        /// Returns true once the routine for the list's Id has run. Returns false when no list was
        /// given or when any exception escaped; such exceptions are shown to the user and logged.
        /// </summary>
        public bool PrintDruckliste(DrucklistenVorschau tmpDL, InvBase pers, MetaKlasse mk)
        {
            try
            {
                // Both values are overwritten on every call, even with null. Later calls and the
                // row helpers read these values, not the arguments.
                tmpKlasse = mk;
                _aktuellesObj = pers;

                // With a null pers, _aktuellePerson keeps whatever an earlier call left there.
                if (_aktuellesObj != null)
                {
                    // The types are compared exactly, so a subclass of these types goes to the
                    // last branch and clears the person.
                    if (pers.GetType() == typeof(Schueler) || pers.GetType() == typeof(Lehrer) || pers.GetType() == typeof(Praktikant))
                    {
                        _aktuellePerson = (Person)pers;
                    }
                    else if (pers.GetType() == typeof(Klasse) || pers.GetType() == typeof(Gruppe))
                    {
                        // nimm einfach den ersten
                        if (((MetaKlasse)_aktuellesObj).Personen.Count > 0)
                        {
                            // An empty class or group leaves _aktuellePerson as it was before this
                            // call.
                            _aktuellePerson = ((MetaKlasse)_aktuellesObj).Personen[0];
                        }
                    }
                    else
                    {
                        _aktuellePerson = null;
                    }
                }

                // The executor is fetched before tmpDL is checked, so even a call that returns
                // false copies the current person and options onto it.
                LLPrintExecutor tmpPrint = CreatePrintExecutor();

                if (tmpDL == null)
                {
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg("Bitte eine Druckliste auswählen !", DateTime.Now, enumErrorIcons.Warning));
                    return false;
                }

                // Many Ids share one routine. Ids with no case here, such as 13 and 33 or anything
                // above 53, go to the default branch, which warns and then prints as DLNoData.
                switch (tmpDL.Id)
                {
                    // Ids 0 to 3 and 42 all go to DLNoData, the same routine the default branch
                    // uses.
                    case 0:
                        {
                            DLNoData(tmpDL, tmpPrint);
                            break;
                        }

                    case 1:
                        {
                            DLNoData(tmpDL, tmpPrint);
                            break;
                        }

                    case 2:
                        {
                            DLNoData(tmpDL, tmpPrint);
                            break;
                        }

                    case 3:
                        {
                            DLNoData(tmpDL, tmpPrint);
                            break;
                        }

                    case 4:
                        {
                            // The host must set funcGetLernmittelDruckliste before list 4 is
                            // printed. If the callback returns null, nothing is printed but the
                            // call still returns true.
                            object rv = funcGetLernmittelDruckliste.Invoke();
                            if (rv != null)
                            {
                                DL4(tmpDL, (List<Lernmittel>)rv, tmpPrint);
                            }
                            break;
                        }

                    case 5:
                        {
                            DL5LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 6:
                        {
                            DL6KLALmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 7:
                        {
                            DL7LmKla(tmpDL, tmpPrint);
                            break;
                        }

                    case 8:
                        {
                            DL8LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 9:
                        {
                            DL9LmLeh(tmpDL, tmpPrint);
                            break;
                        }

                    case 10:
                        {
                            DL10Stat(tmpDL, tmpPrint);
                            break;
                        }

                    case 11:
                        {
                            DL11Log(tmpDL, tmpPrint);
                            break;
                        }

                    case 12:
                        {
                            // _aktuellesObj changes from pers to the class mk, which the row
                            // helpers read. CreatePrintExecutor returns the same instance with the
                            // person and options copied on again.
                            _aktuellesObj = mk;
                            tmpPrint = CreatePrintExecutor();
                            DL12Sch(tmpDL, tmpPrint);
                            break;
                        }

                    case 14:
                        {
                            DL14Pak(tmpDL, tmpPrint);
                            break;
                        }

                    case 15:
                        {
                            DL15LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 16:
                        {
                            DL6KLALmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 17:
                        {
                            DL6KLALmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 18:
                        {
                            DL18LmPak(tmpDL, tmpPrint);
                            break;
                        }

                    case 19:
                        {
                            DL18LmPak(tmpDL, tmpPrint);
                            break;
                        }

                    case 20:
                        {
                            DL18LmPak(tmpDL, tmpPrint);
                            break;
                        }

                    case 21:
                        {
                            DL6KLALmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 22:
                        {
                            DL22LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 23:
                        {
                            DL23LmInv(tmpDL, tmpPrint);
                            break;
                        }

                    case 24:
                        {
                            DL23LmInv2(tmpDL, tmpPrint);
                            break;
                        }

                    case 25:
                        {
                            DL25LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 26:
                        {
                            // List 26 calls the executor directly instead of going through a
                            // per-list routine.
                            tmpPrint.StartNoDataLabel(tmpDL);
                            break;
                        }

                    case 27:
                        {
                            // The class context replaces pers only when a MetaKlasse was passed
                            // in. Otherwise the ID-card print runs for whatever pers was.
                            if (tmpKlasse != null)
                            {
                                _aktuellesObj = tmpKlasse;
                                tmpPrint = CreatePrintExecutor();
                            }
                            Ausweisdruck(tmpDL, tmpPrint);
                            break;
                        }

                    case 28:
                        {
                            if (tmpKlasse != null)
                            {
                                _aktuellesObj = tmpKlasse;
                                tmpPrint = CreatePrintExecutor();
                            }

                            Ausweisdruck(tmpDL, tmpPrint);
                            break;
                        }

                    case 30:
                        {
                            DL30Lm(tmpDL, tmpPrint, Verbleib.Verfuegbar);
                            break;
                        }

                    case 31:
                        {
                            DL30Lm(tmpDL, tmpPrint, Verbleib.Ausgeliehen);
                            break;
                        }

                    case 32:
                        {
                            DL5LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 34:
                        {
                            DL30Lmausgemu(tmpDL, tmpPrint, Verbleib.Ausgemustert);
                            break;
                        }

                    case 35:
                        {
                            // Invoices take _aktuellePerson and the list but not tmpPrint, so the
                            // executor fetched above is not used on this path.
                            PrintRechnung(_aktuellePerson, null, tmpDL);
                            break;
                        }

                    case 36:
                        {
                            DL9LmLeh(tmpDL, tmpPrint);
                            break;
                        }

                    case 37:
                        {
                            DL5LmSch(tmpDL, tmpPrint);
                            break;
                        }


                    case 38:
                        {
                            if (tmpKlasse != null)
                            {
                                _aktuellesObj = tmpKlasse;
                                tmpPrint = CreatePrintExecutor();
                            }
                            DL6KLALmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 39:
                        {
                            DL6KLALmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 40:
                        {
                            PrintRechnungVerkaufBetrieb(_aktuellePerson, null, tmpDL);
                            break;
                        }

                    case 41:
                        {
                            DL14Gruppe(tmpDL, tmpPrint);
                            break;
                        }

                    case 42:
                        {
                            DLNoData(tmpDL, tmpPrint);
                            break;
                        }

                    case 43:
                        {
                            PrintRechnungVerkauf(_aktuellePerson, null, tmpDL);
                            break;
                        }

                    case 44:
                        {
                            DL44Sch(tmpDL, tmpPrint);
                            break;
                        }

                    case 45:
                        {
                            DL5LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 46:
                        {
                            if (tmpKlasse != null)
                            {
                                // Like 47, except CreatePrintExecutor is not called again. The
                                // executor keeps the person and options copied at the top of this
                                // method.
                                _aktuellesObj = tmpKlasse;
                            }
                            DL11LogPreis(tmpDL, tmpPrint);
                            break;
                        }

                    case 47:
                        {
                            if (tmpKlasse != null)
                            {
                                _aktuellesObj = tmpKlasse;
                                tmpPrint = CreatePrintExecutor();
                            }
                            DL11LogPreis(tmpDL, tmpPrint);
                            break;
                        }

                    case 48:
                        {
                            DL48Raum(tmpDL, tmpPrint);
                            break;
                        }

                    case 49:
                        {
                            // PreparePrint49 reads _aktuellePerson without a null check. A null
                            // person raises an exception, which is caught below, so the call
                            // returns false.
                            var plist = PreparePrint49();
                            PrintVerkaufteExemplare2(plist, tmpDL);
                            break;
                        }

                    case 50:
                        {
                            DL15LmSch(tmpDL, tmpPrint);
                            break;
                        }

                    case 51:
                        {
                            _aktuellesObj = mk;
                            tmpPrint = CreatePrintExecutor();
                            DL12Sch(tmpDL, tmpPrint);
                            break;
                        }

                    // Ids 29, 52 and 53 share one path. It uses mk as the current object, whether
                    // or not mk is null.
                    case 29:
                    case 52:
                    case 53:
                        {
                            _aktuellesObj = mk;
                            tmpPrint = CreatePrintExecutor();
                            DL52Exemplare(tmpDL, tmpPrint);
                            break;
                        }

                    default:
                        {
                            // An unknown Id still prints as DLNoData after the warning, and the
                            // call still returns true.
                            _serviceMSGRepo.SetInfoMessage(new InfoMsg("nichts implementiert für Druckliste", enumErrorIcons.Warning));
                            DLNoData(tmpDL, tmpPrint);
                            break;
                        }
                }

                return true;
            }
            catch (Exception ex)
            {
                // The user sees only the exception message, while the log receives the full
                // exception.
                _serviceMSGRepo.SetInfoMessage(new InfoMsg(ex.Message));
                log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Fills one row that describes the school, the class and the current person, then adds it
        /// to dtSubjD. Each column is written only if the row's table has it, so one helper serves
        /// lists with different columns. tmprow should come from dtSubjD.NewRow(). Any exception
        /// that escapes the inner blocks is reported, and the row is then not added.
        /// </summary>
        private void InitSchuldatenDruck(DataTable dtSubjD, DataRow tmprow, int counter, int klassencounter = 0)
        {
            try
            {
                if (tmprow.Table.Columns.Contains("SD_ID"))
                {
                    // SD_ID is stored as text, while SD_KLA_ID below keeps the integer
                    // klassencounter, which defaults to 0.
                    tmprow["SD_ID"] = counter.ToString();
                }
                if (tmprow.Table.Columns.Contains("SD_KLA_ID"))
                {
                    tmprow["SD_KLA_ID"] = klassencounter;
                }
                if (tmprow.Table.Columns.Contains("Schulname"))
                {
                    // _optionen must be set through SetOptionen beforehand. A null _optionen
                    // throws here, goes to the outer catch, and the row is not added.
                    tmprow["Schulname"] = _optionen.Schulname;
                }
                if (tmprow.Table.Columns.Contains("Strasse"))
                {
                    tmprow["Strasse"] = _optionen.Strasse;
                }
                if (tmprow.Table.Columns.Contains("Hausnr"))
                {
                    tmprow["Hausnr"] = _optionen.Hausnr;
                }
                if (tmprow.Table.Columns.Contains("PLZ"))
                {
                    tmprow["PLZ"] = _optionen.PLZ;
                }
                if (tmprow.Table.Columns.Contains("Ort"))
                {
                    tmprow["Ort"] = _optionen.Ort;
                }
                if (tmprow.Table.Columns.Contains("Telefon"))
                {
                    tmprow["Telefon"] = _optionen.Telefon;
                }
                if (tmprow.Table.Columns.Contains("FaxNummer"))
                {
                    tmprow["FaxNummer"] = _optionen.Fax;
                }
                if (tmprow.Table.Columns.Contains("EMail"))
                {
                    tmprow["EMail"] = _optionen.Email;
                }
                if (tmprow.Table.Columns.Contains("Url"))
                {
                    tmprow["Url"] = _optionen.Url;
                }

                // A Klasse object wins over tmpKlasse and also fills Klassenlehrer. For any other
                // object, only Klassenbezeichnung comes from tmpKlasse. The type check is exact,
                // so a Gruppe takes the tmpKlasse branch.
                if (_aktuellesObj?.GetType() == typeof(Klasse))
                {
                    if (tmprow.Table.Columns.Contains("Klassenbezeichnung"))
                    {
                        tmprow["Klassenbezeichnung"] = _aktuellesObj.Bezeichnung;
                    }
                    if (tmprow.Table.Columns.Contains("Klassenlehrer"))
                    {
                        tmprow["Klassenlehrer"] = ((Klasse)_aktuellesObj).Klassenlehrer?.Bezeichnung;
                    }
                }
                else if (tmpKlasse != null)
                {
                    if (tmprow.Table.Columns.Contains("Klassenbezeichnung"))
                    {
                        tmprow["Klassenbezeichnung"] = tmpKlasse.Bezeichnung;
                    }
                }

                // The person block runs after the class block, so it can overwrite
                // Klassenbezeichnung. For example, a teacher gets "Lehrer" and an employee an
                // empty string, even when a class was set above. Two separate try blocks make sure
                // a failure here still leaves the name fields to be filled.
                if (_aktuellePerson != null)
                {
                    try
                    {
                        // personArt values not listed leave the row unchanged.
                        switch (_aktuellePerson.personArt)
                        {
                            case PersonArt.Lehrer:
                                if (tmprow.Table.Columns.Contains("Klassenbezeichnung"))
                                {
                                    tmprow["Klassenbezeichnung"] = "Lehrer";
                                }
                                break;

                            case PersonArt.Schueler:
                                if (_aktuellePerson != null)
                                {
                                    if (tmprow.Table.Columns.Contains("Klassenbezeichnung"))
                                    {
                                        // personArt is trusted for the cast. If it says Schueler
                                        // but the object is another type, the cast throws and the
                                        // catch below logs it.
                                        tmprow["Klassenbezeichnung"] = ((Schueler)_aktuellePerson).KlassenKZ;
                                    }
                                    if (tmprow.Table.Columns.Contains("Erziehungsberechtigter1"))
                                    {
                                        tmprow["Erziehungsberechtigter1"] = ((Schueler)_aktuellePerson).ErzVornamen;
                                    }
                                    if (tmprow.Table.Columns.Contains("Erziehungsberechtigter2"))
                                    {
                                        tmprow["Erziehungsberechtigter2"] = ((Schueler)_aktuellePerson).ErzNachnamen;
                                    }
                                }
                                break;

                            case PersonArt.Praktikant:
                                if (_aktuellePerson != null)
                                {
                                    if (tmprow.Table.Columns.Contains("Klassenbezeichnung"))
                                    {
                                        // KlassenKZ is read through a cast to Praktikant.
                                        // If the cast fails, the inner catch logs it and the name
                                        // fields below are still filled.
                                        tmprow["Klassenbezeichnung"] = ((Praktikant)_aktuellePerson).KlassenKZ;
                                    }
                                }
                                break;

                            case PersonArt.Mitarbeiter:
                                if (tmprow.Table.Columns.Contains("Klassenbezeichnung"))
                                {
                                    tmprow["Klassenbezeichnung"] = "";
                                }
                                break;
                        }
                    }
                    catch (Exception ex)
                    {
                        // The error is only logged. The row may then hold a partial set of person
                        // fields from this block.
                        log.Error(ex);
                    }

                    try
                    {
                        if (tmprow.Table.Columns.Contains("SubjVorname"))
                        {
                            // Only the first name is changed from null to an empty string. The
                            // other fields are copied as they are.
                            tmprow["SubjVorname"] = (_aktuellePerson.Vorname == null ? string.Empty : _aktuellePerson.Vorname);
                        };
                        if (tmprow.Table.Columns.Contains("SubjNachname"))
                        {
                            tmprow["SubjNachname"] = _aktuellePerson.Name;
                        }
                        if (tmprow.Table.Columns.Contains("SubjBarcode"))
                        {
                            // The barcode column receives the person's Id, not a separate code.
                            tmprow["SubjBarcode"] = _aktuellePerson.Id;
                        }
                        if (tmprow.Table.Columns.Contains("SubjGeschlecht"))
                        {
                            tmprow["SubjGeschlecht"] = _aktuellePerson.Geschlecht;
                        }
                        if (tmprow.Table.Columns.Contains("SubjStrasse"))
                        {
                            tmprow["SubjStrasse"] = _aktuellePerson.Strasse;
                        }
                        if (tmprow.Table.Columns.Contains("SubjHausnr"))
                        {
                            tmprow["SubjHausnr"] = _aktuellePerson.HausNr;
                        }
                        if (tmprow.Table.Columns.Contains("SubjPLZ"))
                        {
                            tmprow["SubjPLZ"] = _aktuellePerson.PLZ;
                        }
                        if (tmprow.Table.Columns.Contains("SubjOrt"))
                        {
                            tmprow["SubjOrt"] = _aktuellePerson.Ort;
                        }
                        if (tmprow.Table.Columns.Contains("xDef1"))
                        {
                            // The generic column xDef1 carries the person's phone number.
                            tmprow["xDef1"] = _aktuellePerson.Telefon;
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }
                }

                // Rows.Add comes last. A row whose person fields partly failed in the inner blocks
                // is still added.
                dtSubjD.Rows.Add(tmprow);
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(null, ex);
            }
        }

        /// <summary>
        /// Writes Def1 to Def4 and BarcodeNum without checking that the columns exist. A missing
        /// column throws, the exception is reported, and any columns written before it stay set.
        /// </summary>
        private void InitUEAPDruck(ref DataRow tmprow)
        {
            try
            {
                tmprow["Def1"] = _optionen.Schulname;
                // Joins the address into one string. For example, street S, number N, postcode P
                // and town T give "S N-P T".
                tmprow["Def2"] = _optionen.Strasse + " " + _optionen.Hausnr + "-" + _optionen.PLZ + " " + _optionen.Ort;

                // Def3 and Def4 are filled even when there is no current person. The date becomes
                // null, and the picture provider is asked with a null person.
                tmprow["Def3"] = GetPersonenPicPath(_aktuellePerson?.Id);
                tmprow["Def4"] = _aktuellePerson?.GebDat;

                tmprow["BarcodeNum"] = "123";
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(null, ex);
            }
        }

        /// <summary>
        /// Builds one LernmittelKlaSch per copy that the current person holds. Each entry contains
        /// exactly that copy in Exemplare, so the result has as many entries as GetExemplarePerson
        /// returns. _aktuellePerson must not be null.
        /// </summary>
        private List<LernmittelKlaSch> PreparePrint49()
        {
            var retList = new List<LernmittelKlaSch>();
            var x = _serviceLernmittel.GetExemplarePerson(_aktuellePerson.Id, _aktuellePerson.personArt);
            foreach (var le in x)
            {
                var tmpLKS = new LernmittelKlaSch();
                tmpLKS.Id = le.Id;
                tmpLKS.DatumEingang = le.BeschaffungsDatum;
                // KaufDatum gets the loan date in its default string form, not the purchase date.
                tmpLKS.KaufDatum = le.AusleihDatum.ToString();
                tmpLKS.personArt = le.personArt;
                tmpLKS.PersonId = le.IdLeihnehmer;
                tmpLKS.PersonName = _aktuellePerson.Name;
                tmpLKS.PersonVorname = _aktuellePerson.Vorname;

                // If no teaching material is found for the copy, Titel1 and Preis keep their
                // default values, but the entry is still added.
                var tmpLblEx = _serviceLernmittel.GetLernmittelById(le.IdLernmittel);
                if (tmpLblEx != null)
                {
                    tmpLKS.Titel1 = tmpLblEx.Titel1;
                    tmpLKS.Preis = tmpLblEx.PreisSchueler;
                }
                tmpLKS.Exemplare.Add(le);
                retList.Add(tmpLKS);
            }
            return retList;
        }

        /// <summary>
        /// Callbacks that the host sets to supply data. In this file, only case 4 of
        /// PrintDruckliste calls one, funcGetLernmittelDruckliste, and it does so without a null
        /// check.
        /// </summary>
        public Func<List<Lernmittel>> funcGetLernmittelDruckliste { get; set; }
        public Func<List<Paket>> funcGetPaketeDruckliste { get; set; }
        public Func<Person, List<Exemplar>> funcGetListExemplareDruck { get; set; }

        public bool DesignerDruckliste(DrucklistenVorschau tmpDL, Person tmpObj, MetaKlasse mk)
        {
            return false;
        }

        private List<Lernmittel> GetDefaultLernmittel()
        {
            // Passes straight through to the demo data of the teaching-material service.
            return _serviceLernmittel.GetDemodata();
        }

        private List<Paket> GetDefaultPaket()
        {
            var ret = new List<Paket>();

            // Returns one Paket named Testpaket that is already marked selected.
            ret.Add(new Paket { Bezeichnung = "Testpaket", isSelected = true });

            return ret;
        }

        /// <summary>
        /// Removes the euro sign instead of adding one. For example, "12,50 €" becomes "12,50". A
        /// null value becomes "0,00", and a string without the sign is returned unchanged and
        /// untrimmed.
        /// </summary>
        private string AddEuroZeichen(string v)
        {
            if (v == null) return "0,00";
            if (v.Contains("€"))
            {
                return v.Replace("€", "")?.Trim();
            }

            return v;
        }

        /// <summary>
        /// Public, so the host can read or set it. PrintDruckliste overwrites it for person, class
        /// and group objects, and CreatePrintExecutor copies it onto the executor.
        /// </summary>
        public Person _aktuellePerson { get; set; }
        /// <summary>
        /// The object being printed. It is normally pers, but some list Ids switch it to mk or
        /// tmpKlasse. The row helpers check its exact type.
        /// </summary>
        private InvBase _aktuellesObj { get; set; }

        /// <summary>
        /// Writes a written-down value into Preis_Aktuell, and into Kaufpreis if that column
        /// exists. A missing date, or a date in the year 1900, counts as no date and uses today
        /// with aktuellerPreis. A real date with no current price uses that date with the row's
        /// Preis_Leiher. A real date with a current price uses today with aktuellerPreis.
        /// </summary>
        private static void BerechneaktuellenPreis(string aktuellerPreis, DateTime? BeschaffungsDatum, DataRow newRow)
        {
            try
            {
                if (BeschaffungsDatum == null || BeschaffungsDatum.Value.Year == 1900)
                {
                    newRow["Preis_Aktuell"] = ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, aktuellerPreis);
                }
                else if (string.IsNullOrEmpty(aktuellerPreis))
                {
                    // This branch needs a Preis_Leiher column. If the column is missing, the catch
                    // sets Preis_Aktuell to "0".
                    newRow["Preis_Aktuell"] = ExemplarAbschreibung.GetAbschreibewertStr(BeschaffungsDatum, newRow["Preis_Leiher"].ToString());
                }
                else
                {
                    newRow["Preis_Aktuell"] = ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, aktuellerPreis);
                }
                if (newRow.Table.Columns.Contains("Kaufpreis"))
                {
                    newRow["Kaufpreis"] = newRow["Preis_Aktuell"];
                }
            }
            catch (Exception)
            {
                // On any failure, Kaufpreis is not filled, even when the column exists.
                newRow["Preis_Aktuell"] = "0";
            }
        }

        /// <summary>
        /// The class passed to the last PrintDruckliste call. It fills in Klassenbezeichnung when
        /// the current object is not a Klasse, and cases 27, 28, 38, 46 and 47 switch _aktuellesObj
        /// to it.
        /// </summary>
        MetaKlasse tmpKlasse;
        private double addierterPreis;
        /// <summary>
        /// Set only through SetOptionen. It is read by the row helpers and copied onto the
        /// executor.
        /// </summary>
        private OptionenObj _optionen;

        /// <summary>
        /// Strips the euro sign and parses with the current culture. A culture that uses a decimal
        /// comma turns "12,50€" into 12.5. Text that cannot be parsed gives 0. A null string throws
        /// on Replace, and the empty catch also gives 0.
        /// </summary>
        private double GetPreisFromString(string v)
        {
            try
            {
                double Zeilenpreis = 0;
                double.TryParse(v.Replace("€", ""), out Zeilenpreis);
                return Zeilenpreis;
            }
            catch (Exception)
            {
            }
            return 0;
        }

        private void eveSaveEditedPrintVorlage(object sender, string e)
        {
            // The cast assumes the executor raises the event with the edited DrucklistenVorschau
            // as sender.
            _serviceConfig.CreateDrucklistenData((Entities.DrucklistenVorschau)sender);
        }

        /// <summary>
        /// Opens the Listen subfolder of the application start folder through the shell.
        /// folderAppStart must end with a path separator for the joined path to be right. Failures
        /// are only logged, and the user sees no message.
        /// </summary>
        public void OpenExplorer(int v)
        {
            try
            {
                Process.Start(_configurationDatabase.folderAppStart + @"Listen\");
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// The path always comes from the picture provider for _aktuellePerson.
        /// </summary>
        private string GetPersonenPicPath(string id)
        {
            return _servicePictureProvider.GetPathImagePerson(_aktuellePerson);
        }

        /// <summary>
        /// Finds one layout by exact version and by name, without regard to case. Any description
        /// matches, and a row is skipped only when aktiv is false. Returns null when there is no
        /// match. On an error, it shows the message and returns null.
        /// </summary>
        private byte[] GetDrucklisteFromDB(string fileName, int version)
        {
            try
            {
                fileName.Trim();

                using (var c = new ModelDBInventory())
                {
                    var res = c.BU_Druckliste.Where(s => s.filename.ToLower() == fileName.ToLower() && s.version == version && s.aktiv != false).FirstOrDefault();
                    return res?.fileobj;
                }
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg(ex.Message));
                return null;
            }
        }

        /// <summary>
        /// Layout lookup by list only, with no version. A null list or empty file name gives null
        /// without a message. Bytes already on the list are returned without a query. Otherwise it
        /// tries, in order: an active ListnLabel row, any ListnLabel row, then any row with that
        /// name. If all fail, it reports the missing file and returns null.
        /// </summary>
        private byte[] GetDrucklisteFromDB(DrucklistenVorschau dlv)
        {
            if (dlv == null)
            {
                return null;
            }

            if (string.IsNullOrEmpty(dlv.FileName))
            {
                return null;
            }

            try
            {
                dlv.FileName?.Trim();

                using (var c = new ModelDBInventory())
                {
                    if (dlv.Druckliste == null)
                    {
                        var res = c.BU_Druckliste.Where(s => s.filename.ToLower() == dlv.FileName.ToLower() && s.beschreibung == "ListnLabel" && s.aktiv == true).FirstOrDefault();

                        if (res != null)
                        {
                            // The bytes are stored on the list, so later calls return them without
                            // querying the database.
                            dlv.Druckliste = res?.fileobj;
                            return res?.fileobj;
                        }
                    }
                    else
                    {
                        return dlv.Druckliste;
                    }

                    var resalt = c.BU_Druckliste.Where(s => s.filename.ToLower() == dlv.FileName.ToLower() && s.beschreibung == "ListnLabel").FirstOrDefault();
                    if (resalt != null)
                    {
                        dlv.Druckliste = resalt?.fileobj;
                        return resalt?.fileobj;
                    }

                    var resold = c.BU_Druckliste.Where(s => s.filename.ToLower() == dlv.FileName.ToLower()).FirstOrDefault();
                    if (resold != null)
                    {
                        // This last fallback does not store the bytes on the list, so the next
                        // call queries the database again.
                        return resold?.fileobj;
                    }

                    _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Druckliste mit Namen:" + dlv.FileName + " gefunden."));
                }

                return null;
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg(ex.Message));
                return null;
            }
        }

        /// <summary>
        /// Highest stored version of a ListnLabel layout. When there are no rows, Max throws, and
        /// the catch turns that into 0. The file name is compared exactly as passed in.
        /// </summary>
        private int GetDrucklistenHighestVersion(string filename, bool notaktiv, ModelDBInventory context)
        {
            int maxVersion = 0;
            try
            {
                maxVersion = context.BU_Druckliste.Where(s => s.filename == filename && s.beschreibung == "ListnLabel").Max(p => p.version);
            }
            catch (Exception)
            {
                maxVersion = 0;
            }
            return maxVersion;
        }

        /// <summary>
        /// Thumbnail of the newest version. For example, stored versions 1, 2 and 3 give the
        /// thumbnail of version 3. With no rows, version 0 is looked up, so the result is null
        /// unless a version-0 row exists.
        /// </summary>
        public byte[] GetDrucklisteFromDBThumb(string fileName)
        {
            int resVersionsnummer = 0;
            try
            {
                fileName.Trim();

                using (var c = new ModelDBInventory())
                {
                    resVersionsnummer = GetDrucklistenHighestVersion(fileName.ToLower(), false, c);

                    var res = c.BU_Druckliste.Where(s => s.beschreibung == "ListnLabel" && s.filename.ToLower() == fileName.ToLower() && s.version == resVersionsnummer).FirstOrDefault();
                    return res?.fileobjthumbnail;
                }
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg(ex.Message));
                return null;
            }
        }

        /// <summary>
        /// Same thumbnail lookup as above, but for a version chosen by the caller. It returns null
        /// when there is no match or when an error has been reported.
        /// </summary>
        public byte[] GetDrucklisteFromDBThumb(string fileName, int version)
        {
            try
            {
                fileName.Trim();

                using (var c = new ModelDBInventory())
                {
                    var res = c.BU_Druckliste.Where(s => s.beschreibung == "ListnLabel" && s.filename.ToLower() == fileName.ToLower() && s.version == version).FirstOrDefault();
                    return res?.fileobjthumbnail;
                }
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg(ex.Message));
                return null;
            }
        }

        public List<InventoryBibliothek.Schule> InitSchulen()
        {
            return null;
        }

        public List<InventoryBibliothek.Schuljahr> InitSchuljahr()
        {
            return null;
        }
    }
}
