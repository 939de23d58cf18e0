/*
 * Sends print requests from the WPF inventory UI to the report manager reached through the shared
 * base data (b.db.LLPrintManager), choosing the report by the numeric Id of a DrucklistenVorschau
 * and checking that the selected tree object has the right type; otherwise a warning goes to the
 * info-message repository. Several reports pull their rows through delegate properties that the
 * caller must set before printing. It also copies default table, picture and report files into the
 * configured folders, lists the report files in the Listen folder, loads schools and school years
 * according to the host program, and maps database entities onto print-side objects. Most public
 * print methods forward straight to one report-manager method.
 */
using EFEntities;

using Entities;

using InterfacesService;

using InventoryBibliothek;

using InventoryDBLib;
using static InventoryDBLib.helper;
using HostProgramm = InventoryDBLib.helper.HostProgramm;

using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Common.Services
{
    /// <summary>
    /// Keeps no print state of its own beyond the school year and the delegates; every report call
    /// goes through b.db.LLPrintManager, so b and b.db must be set up before any print method runs.
    /// </summary>
    public class PrintService : IPrintService
    {
        /// <summary>
        /// Shared base data: folder paths, options, host type, database access and the report
        /// manager all come from here.
        /// </summary>
        private readonly BaseDBData b;
        /// <summary>
        /// Receives every user warning this class raises; a wrong or missing selection never
        /// throws, it only posts an InfoMsg here.
        /// </summary>
        private readonly Business.IInfoMsgRepository _imr;
        private readonly IPictureProvider _servicePictureProvider;
        private readonly InterfacesService.IPersonenService _servicePersonen;

        private string _aktuellesSchuljahr;
        /// <summary>
        /// Starts null and is invoked without a null check in cases 4, 8, 10, 11, 15, 25 and 50, so
        /// it must be assigned before one of those reports is requested, or a
        /// NullReferenceException results.
        /// </summary>
        private Func<List<Lernmittel>> _funcGetLernmittelDruckliste;
        /// <summary>
        /// Read by cases 18 to 21; the same rule applies: it must be assigned before one of those
        /// reports is chosen.
        /// </summary>
        private Func<List<Paket>> _funcGetPaketeDruckliste;
        private Func<Person, List<Exemplar>> _funcGetListExemplareDruck;

        /// <summary>
        /// Only stores the dependencies; no folder or database access happens until a method is
        /// called.
        /// </summary>
        public PrintService(BaseDBData u_base, Business.IInfoMsgRepository imr, IPictureProvider pp)
        {
            _servicePictureProvider = pp;
            b = u_base;
            _imr = imr;
        }

        /// <summary>
        /// Passed to the teacher list report (case 13 of the dispatch); it stays null until a
        /// caller assigns it.
        /// </summary>
        public string AktuellesSchuljahr
        {
            get => _aktuellesSchuljahr;
            set => _aktuellesSchuljahr = value;
        }

        public System.Func<List<Lernmittel>> funcGetLernmittelDruckliste
        {
            get => _funcGetLernmittelDruckliste;
            set => _funcGetLernmittelDruckliste = value;
        }

        public System.Func<List<Paket>> funcGetPaketeDruckliste
        {
            get => _funcGetPaketeDruckliste;
            set => _funcGetPaketeDruckliste = value;
        }

        public System.Func<Person, List<Exemplar>> funcGetListExemplareDruck
        {
            get => _funcGetListExemplareDruck;
            set => _funcGetListExemplareDruck = value;
        }

        /// <summary>
        /// Runs only when b._CreateSystemFolders is set. For each of three source folders under the
        /// startup path (Tabellen, Pics, Listen) it copies every file into the matching target
        /// folder unless a file of that name is already there, so copies the user has edited
        /// survive a restart. Paths are built by plain concatenation, so the startup path and each
        /// target folder must end with a path separator. A missing source folder makes
        /// Directory.GetFiles throw DirectoryNotFoundException, which is not caught here.
        /// </summary>
        public void InitEnvironment()
        {
            if (b._CreateSystemFolders)
            {
                // A null target folder skips this whole group; the other two groups are still
                // handled.
                if (b._folderTabellen != null)
                {
                    foreach (string Datei in Directory.GetFiles(b._folderApplicationStartupPath + "Tabellen"))
                    {
                        // The file name is the last segment after splitting on backslashes, e.g.
                        // "Start\Tabellen\a.xml" gives "a.xml"; forward slashes are not treated as
                        // separators.
                        string[] tU = Datei.Split(new char[] { '\\' });
                        // Only missing files are copied; although Copy is called with overwrite
                        // true, an existing target file is never replaced because of this check.
                        if (!File.Exists(b._folderTabellen + tU[tU.Length - 1]))
                        {
                            File.Copy(Datei, b._folderTabellen + tU[tU.Length - 1], true);
                        }
                    }
                }
                // Same copy-if-missing step for the picture folder.
                if (b._folderLernmittelPics != null)
                {
                    foreach (string Datei in Directory.GetFiles(b._folderApplicationStartupPath + "Pics"))
                    {
                        string[] tU = Datei.Split(new char[] { '\\' });
                        if (!File.Exists(b._folderLernmittelPics + tU[tU.Length - 1]))
                        {
                            File.Copy(Datei, b._folderLernmittelPics + tU[tU.Length - 1], true);
                        }
                    }
                }
                // Same copy-if-missing step for the report layouts in Listen.
                if (b._folderDrucklisten != null)
                {
                    foreach (string Datei in Directory.GetFiles(b._folderApplicationStartupPath + "Listen"))
                    {
                        string[] tU = Datei.Split(new char[] { '\\' });
                        if (!File.Exists(b._folderDrucklisten + tU[tU.Length - 1]))
                        {
                            File.Copy(Datei, b._folderDrucklisten + tU[tU.Length - 1], true);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs the report whose Id matches tmpDL.Id. tmpObj is the current selection and is
        /// checked with exact GetType comparisons, so a subclass of Klasse, Gruppe, Schueler or
        /// Lehrer is rejected with a warning. mk is a fallback class used by cases 12, 16 and 51
        /// when the selection is some other type. Ids with no case, or with an empty case, do
        /// nothing and show no message.
        /// </summary>
        private void FindDruckliste(DrucklistenVorschau tmpDL, InvBase tmpObj, MetaKlasse mk)
        {
            // A null list only shows a warning.
            if (tmpDL == null)
            {
                _imr.SetInfoMessage(new InfoMsg("Bitte eine Druckliste auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                return;
            }
            // Holds a delegate result as object; each case casts it back. When the delegate
            // returns null, most cases end silently with break, while case 8 posts a warning
            // instead.
            object tmpData = null;
            switch (tmpDL.Id)
            {
                // Cases 1 to 3 need no selection and no data; the report manager gathers its own
                // input.
                case 1: // "Lehrmittel&Scanner_-_Vorlage"
                    b.db.LLPrintManager.btnLehrmittelausgabe_Click();
                    break;

                case 2: // "Lehrmittelrückgabe_Scanner_-_Vorlage"
                    b.db.LLPrintManager.btnLehrmittelrueckgabe_Click();
                    break;

                case 3: // Testbarcodes für Scanner
                    b.db.LLPrintManager.btnTestBarcodes_Click();
                    break;

                // Needs funcGetLernmittelDruckliste; a null list skips the print without a
                // message.
                case 4:
                    tmpData = funcGetLernmittelDruckliste();
                    if (tmpData == null) break;
                    b.db.LLPrintManager.btnLernmittel_Click((List<Lernmittel>)tmpData);
                    break;

                case 5: // "Leihliste-Schüler"
                    if (tmpObj != null)
                    {
                        // Only an object whose runtime type is exactly Schueler is printed; it is
                        // passed on as Person.
                        if (tmpObj.GetType() == typeof(Schueler))
                        {
                            b.db.LLPrintManager.btnDLLERNdSCh_Click((Person)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte einen Schueler auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte einen Schueler auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 6: // "Leihliste-alle-Schüler-d-KL"
                    if (tmpObj != null)
                    {
                        // Both Klasse and Gruppe are accepted and passed as MetaKlasse; any other
                        // selection gets the class-or-group warning.
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.btnDLAllLMdSchdKla_Click((MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 7: // "Leihliste-alle-x-der-KL"
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.btnDLLERNdKLA_Click((MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 8: // "Barcodes-Lernmittel"
                    // Collects the id column of every row returned for each selected Lernmittel
                    // into one label list, e.g. two items with 3 and 2 rows give 5 labels. If one
                    // item returns no table, a warning names its Id and the remaining items are
                    // still collected.
                    tmpData = funcGetLernmittelDruckliste();
                    if (tmpData != null)
                    {
                        List<string> listBarcodes = new List<string>();
                        foreach (Lernmittel tmpLernm in (List<Lernmittel>)tmpData)
                        {
                            DataTable tmpDT = b.db.getDB_BU_INDIBooksAll(tmpLernm.Id);
                            if (tmpDT != null)
                            {
                                foreach (DataRow row in tmpDT.Rows)
                                {
                                    listBarcodes.Add(row["id"].ToString());
                                }
                            }
                            else _imr.SetInfoMessage(new InfoMsg("Das Lernmittel wurde nicht gefunden! Bu_indi:" + tmpLernm.Id.ToString(), DateTime.Now, enumErrorIcons.Warnung));
                        }
                        // Called even when no ids were collected, so the report manager receives
                        // an empty array in that case.
                        b.db.LLPrintManager.btnLMExemplare_Druck(listBarcodes.ToArray());
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte Auswahl treffen!", DateTime.Now, enumErrorIcons.Warnung));

                    break;

                case 9: // "Leihliste-alle-x-der-Lehrer"
                    if (tmpObj != null)
                    {
                        // A single teacher is passed typed as Lehrer. A Gruppe is accepted only
                        // when its Bezeichnung is exactly "Lehrer" (case-sensitive), and then the
                        // group object itself is passed to the other overload.
                        if (tmpObj.GetType() == typeof(Lehrer))
                        {
                            b.db.LLPrintManager.btnDLLERNdLEH_Click((Lehrer)tmpObj);
                        }
                        else if (tmpObj.GetType() == typeof(Gruppe))
                        {
                            if (tmpObj.Bezeichnung == "Lehrer")
                            {
                                b.db.LLPrintManager.btnDLLERNdLEH_Click(tmpObj);
                            }
                            else _imr.SetInfoMessage(new InfoMsg("Dieser Knoten enthält keine Lehrer !", DateTime.Now, enumErrorIcons.Warnung));
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte einen Lehrer auswählen!", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte einen Lehrer auswählen!", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 10: // "Lernmittelstatistik-Ausleihe"
                    tmpData = funcGetLernmittelDruckliste();
                    if (tmpData == null) break;
                    b.db.LLPrintManager.btnDLStatistik_Click((List<Lernmittel>)tmpData);
                    break;

                case 11: //"LogBuch-Lernmittel"
                    tmpData = funcGetLernmittelDruckliste();
                    if (tmpData == null) break;
                    b.db.LLPrintManager.btnDLLogBuchLM_Click((List<Lernmittel>)tmpData);
                    break;

                case 12: // "Schueler-dieser-KL"
                    if (tmpObj != null)
                    {
                        // Class or group prints directly; any other non-null selection falls back
                        // to mk.
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.btnDLSchuelerDKlasse_Click((MetaKlasse)tmpObj);
                        }
                        else
                        {
                            // Any exception from the fallback print is discarded, so the user sees
                            // neither a report nor a message.
                            try
                            {
                                b.db.LLPrintManager.btnDLSchuelerDKlasse_Click(mk);
                            }
                            catch (Exception) { }
                        }
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));

                    break;

                case 13: // "LehrerListe"
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Lehrer))
                        {
                            // A single teacher is wrapped in a one-element list, and the current
                            // school year goes along with it.
                            b.db.LLPrintManager.btnDLLehrer_Click(new List<Lehrer> { (Lehrer)tmpObj }, AktuellesSchuljahr);
                        }
                        else if (tmpObj.GetType() == typeof(Gruppe))
                        {
                            List<Lehrer> tmpList = new List<Lehrer>();
                            // Only the teachers among the group's members are listed.
                            foreach (Lehrer p in ((Gruppe)tmpObj).Personen.OfType<Lehrer>())
                            {
                                tmpList.Add(p);
                            }
                            // A group with no teachers still reaches the report as an empty list.
                            b.db.LLPrintManager.btnDLLehrer_Click(tmpList, AktuellesSchuljahr);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte einen Lehrer auswählen!", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte einen Lehrer auswählen!", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 14: // "Paketeauswertung"
                    // Cases 14 and 17 need no selection.
                    b.db.LLPrintManager.btnPaketeDruckliste_Click();
                    break;

                case 15: // "verliehene LMs der KLasse"
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            // The delegate is read only after the type check passes; a null list
                            // ends the case without a message.
                            tmpData = funcGetLernmittelDruckliste();
                            if (tmpData == null) break;
                            b.db.LLPrintManager.BtnverlieheneLMKlassen_Click((List<Lernmittel>)tmpData, (MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 16: // "LM_all_vergeben"
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            // Unlike cases 12 and 51, the fallback to mk for other selection types
                            // is not wrapped in a try, so its exceptions reach the caller.
                            b.db.LLPrintManager.btnAlleLManSchuelerVergeben(new List<MetaKlasse> { (MetaKlasse)tmpObj });
                        }
                        else b.db.LLPrintManager.btnAlleLManSchuelerVergeben(new List<MetaKlasse> { mk });
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 17: // "Klassenlisten"
                    b.db.LLPrintManager.btnKlassenDruckliste_Click();
                    break;

                case 18: //"Paketauswertung-Kaufliste"
                    // Cases 18 and 19 read packages through funcGetPaketeDruckliste; a null list
                    // ends the case silently.
                    tmpData = funcGetPaketeDruckliste();
                    if (tmpData == null) break;
                    b.db.LLPrintManager.btnDLPaketKaufliste_Click((List<Paket>)tmpData);
                    break;

                case 19: //"Paketauswertung-Leihliste"
                    tmpData = funcGetPaketeDruckliste();
                    if (tmpData == null) break;
                    b.db.LLPrintManager.btnDLPaketLeihliste_Click((List<Paket>)tmpData);
                    break;

                case 20: // "PaketeauswertungGutschein",
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            // Needs both a class or group selection and a package list; with a
                            // valid selection but a null list, nothing is printed and no warning
                            // is shown.
                            tmpData = funcGetPaketeDruckliste();
                            if (tmpData == null) break;
                            b.db.LLPrintManager.btnDLPaketGutschein((List<Paket>)tmpData, (MetaKlasse)tmpObj);

                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));

                    break;

                case 21: // "KombiKlasse_LM_u_Paket"
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            tmpData = funcGetPaketeDruckliste();
                            if (tmpData == null) break;
                            // Like case 16, the single class is wrapped in a one-element list for
                            // the report.
                            b.db.LLPrintManager.btnDLKombiKlassePaket(new List<MetaKlasse> { (MetaKlasse)tmpObj }, (List<Paket>)tmpData);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));

                    break;

                case 22: // "exCheck",                                                        // Exemplarprüfung von ausgewählten Lernmittel
                    // Cases 22 to 24 need no selection; the report manager works on its own
                    // current state.
                    b.db.LLPrintManager.CheckExemplare();
                    break;

                case 23: // "Inventur_selected"
                    b.db.LLPrintManager.InventurShowSelected();
                    break;

                case 24: // "in_Ausmusterung_nicht_selected"
                    b.db.LLPrintManager.InventurShowUnSelected();
                    break;

                case 25: // "Ausmuster_Barcodes_Drucken"
                    // Same collection pattern as case 8 but with a different row query per
                    // Lernmittel; unlike case 8, a null delegate result ends the case with no
                    // warning.
                    tmpData = funcGetLernmittelDruckliste();
                    if (tmpData == null) break;
                    List<string> listBarcodesAus = new List<string>();
                    foreach (Lernmittel tmpLernm in (List<Lernmittel>)tmpData)
                    {
                        DataTable tmpDT = b.db.getDB_BU_INDIAllBCDruckIsFalse(tmpLernm.Id);
                        if (tmpDT != null)
                        {
                            foreach (DataRow row in tmpDT.Rows)
                            {
                                listBarcodesAus.Add(row["id"].ToString());
                            }
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Kein Datensatz gefunden!", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    b.db.LLPrintManager.btnLMExemplare_Druck(listBarcodesAus.ToArray());
                    break;

                case 26: // "SchAusweis_Anwesenheit";
                    // Cases 26 to 28 share the same class-or-group check and warning text; they
                    // differ only in the report-manager method called.
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.ButtonDlSchAusweisAusen_Click((MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Keine Klasse/Gruppe ausgewählt!", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Keine Klasse/Gruppe ausgewählt!", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 27: //"SchAusweis_Innen":
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.ButtonDLSchAusweisInnen_Click((MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Keine Klasse/Gruppe ausgewählt!", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Keine Klasse/Gruppe ausgewählt!", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                case 28: // "SchAusweis_IdKarte":
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.ButtonDLSchAusweisIdVorne_Click((MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Keine Klasse/Gruppe ausgewählt!", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Keine Klasse/Gruppe ausgewählt!", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                // Cases 29 to 31 need no selection.
                case 29: // "Praktikantenliste":
                    b.db.LLPrintManager.btnDLPraktikanten_Click();
                    break;

                case 30: // "LM_Verkauft":
                    b.db.LLPrintManager.btnDLLMVerkauft_Click();
                    break;

                case 31: // "LM_Verschwunden":
                    b.db.LLPrintManager.btnDLLMVerschwunden_Click();
                    break;

                case 32:
                    break;

                case 33:
                    break;

                case 34:
                    break;

                case 35:
                    break;

                case 36:
                    break;

                case 37:
                    break;

                case 38:
                    break;

                case 39:
                    break;

                case 40:
                    break;

                case 41:
                    break;

                case 42:
                    break;

                case 43:
                    break;

                case 44:
                    break;

                case 45:
                    break;

                case 46: //"LernmittelPerson_History":
                    // A selection that is no person, or none, reaches the print as a null
                    // student, which asks for a person.
                    b.db.LLPrintManager.btnDLLogBuch_Click(ConvertSchuelerToSchueler(tmpObj as Person), "LogBuchungenPerson.lst");
                    break;

                case 47: //"LernmittelPerson_History_Einzeln":
                    // Same call as case 46; only the layout file name differs.
                    b.db.LLPrintManager.btnDLLogBuch_Click(ConvertSchuelerToSchueler(tmpObj as Person), "LogBuch.lst");
                    break;

                case 48:
                    break;

                case 49:
                    break;

                // Same steps as case 15: a class or group plus a Lernmittel list, each failing
                // case handled the same way.
                case 50: // "LehrmittelPerson_aktuell":
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            tmpData = funcGetLernmittelDruckliste();
                            if (tmpData == null) break;
                            b.db.LLPrintManager.BtnverlieheneLMKlassen_Click((List<Lernmittel>)tmpData, (MetaKlasse)tmpObj);
                        }
                        else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));

                    break;

                // Same steps as case 12, including the fallback to mk and the discarded exception.
                case 51: //"unbekannt":
                    if (tmpObj != null)
                    {
                        if (tmpObj.GetType() == typeof(Klasse) || tmpObj.GetType() == typeof(Gruppe))
                        {
                            b.db.LLPrintManager.btnDLSchuelerDKlasse_Click((MetaKlasse)tmpObj);
                        }
                        else
                        {
                            try
                            {
                                b.db.LLPrintManager.btnDLSchuelerDKlasse_Click(mk);
                            }
                            catch (Exception) { }
                        }
                    }
                    else _imr.SetInfoMessage(new InfoMsg("Bitte eine Klasse oder Gruppe auswählen !", DateTime.Now, enumErrorIcons.Warnung));
                    break;

                // Unknown Ids do nothing and show no message.
                default:
                    break;
            }
        }

        /// <summary>
        /// Copies one database row into a Lernmittel. Titel1, Titel2, ISBN and Bezeichnung turn
        /// null into an empty string; the other scalar fields are copied unchanged. item must not
        /// be null, since its title is read directly in the first assignment. Related objects
        /// (Fach, Schulart, Ort, Ort_Art, Profil) are always created, so callers never get a null
        /// aktFach, aktSchulart, aktOrt or ProfilLM; a missing related row only leaves their
        /// Bezeichnung and Id null.
        /// </summary>
        public Lernmittel MapLernmittel(est_lernmittel item)
        {
            Lernmittel lm = null;
            lm = new Lernmittel() { Titel1 = item.buchtitel1 == null ? string.Empty : item.buchtitel1, Titel2 = item.buchtitel2 == null ? string.Empty : item.buchtitel2 };

            lm.Id = item.buchid;

            lm.ISBN = (item.isbnnr == null ? string.Empty : item.isbnnr);
            lm.Auflage = item.auflage;
            lm.Autor = item.autoren;
            lm.Bemerkung = item.bemerkungen;
            lm.BestellNr = item.bestellbestand;
            lm.MindestbestellMenge = item.mindestbestand;
            lm.Verlag = item.verlag;
            lm.VerlagBestNr = item.verlagbestnr;
            lm.Bezeichnung = item.bezeichnung == null ? string.Empty : item.bezeichnung;
            lm.Herausgeber = item.herausgeber;
            lm.Jahrgang = item?.jahrgang?.bezeichnung;
            lm.JahrgangAb = item.jahrgang_ab;
            lm.JahrgangBis = item.jahrgang_bis;
            // Column and property names do not pair one to one: preis_schule goes to PreisListe,
            // preis_leiher to PreisSchueler and preis_ms to PreisSchule.
            lm.PreisListe = item.preis_schule;
            lm.PreisSchueler = item.preis_leiher;
            lm.PreisSchule = item.preis_ms;
            lm.LmArt = item.lmart;
            lm.sort = item.sort;

            if (item.isbnnr == null)
                lm.ISBN = string.Empty;
            else
                lm.ISBN = item.isbnnr;

            // Ids become strings; with a null related entity the ?. chain yields null for the Id
            // instead of throwing.
            lm.aktFach = new Fach() { Bezeichnung = item.fach?.bezeichnung, Id = item.fach?.id.ToString() } ;
            lm.aktSchulart = new Schulart() { Bezeichnung = item.schulart?.bezeichnung, Id = item.schulart?.id.ToString() };
            lm.aktOrt = new Ort();
            lm.aktOrt.Bemerkung = item.ort?.bemerkung;
            lm.aktOrt.Bezeichnung = item.ort?.bezeichnung;
            lm.aktOrt.Id = item.ort?.id.ToString();
            lm.aktOrt.LagerArt = new Ort_Art() { Bezeichnung = item.ort?.ortart?.bezeichnung, Id = item.ort?.ortart?.id.ToString() };
            lm.ProfilLM = new Profil() { Bezeichnung = item.profil?.bezeichnung, Id = item.profil?.id.ToString() };

            // Cleared after every assignment so the freshly mapped object and its location start
            // out as unchanged.
            lm.aktOrt.hasChanges = false;
            lm.hasChanges = false;
            return lm;
        }

        /// <summary>
        /// Fills price columns of a report row from a Lernmittel and an Exemplar, writing only
        /// columns that exist in the row's table, so one method serves tables with different
        /// schemas. Kaufpreis and Preis_Aktuell both get the depreciation value computed from the
        /// exemplar's procurement date and PreisSchueler.
        /// </summary>
        private static void SubjDatenExtraMappingLM(Lernmittel lm, Exemplar ex, DataRow dr)
        {
            if (dr.Table.Columns.Contains("Preis_leiher"))
            {
                dr["Preis_leiher"] = lm?.PreisSchueler;
            }
            if (dr.Table.Columns.Contains("Preis_schule"))
            {
                dr["Preis_schule"] = lm?.PreisSchule;
            }
            if (dr.Table.Columns.Contains("Preis_ms"))
            {
                dr["Preis_ms"] = lm?.PreisListe;
            }
            if (dr.Table.Columns.Contains("Kaufpreis"))
            {
                dr["Kaufpreis"] = ExemplarAbschreibung.GetAbschreibewertStr(ex?.BeschaffungsDatum, lm?.PreisSchueler);
            }
            if (dr.Table.Columns.Contains("Preis_Aktuell"))
            {
                dr["Preis_Aktuell"] = ExemplarAbschreibung.GetAbschreibewertStr(ex?.BeschaffungsDatum, lm?.PreisSchueler);
            }
        }

        /// <summary>
        /// Writes title, barcode and ISBN from a Lernmittel row into a log report row; a null
        /// source leaves the row untouched, and only columns the table has are written.
        /// </summary>
        private static void MappingLogBuchBesta(est_lernmittel bube, DataRow dr)
        {
            if (bube != null)
            {
                if (dr.Table.Columns.Contains("LMtitel1"))
                {
                    dr["LMtitel1"] = bube.buchtitel1;
                }
                if (dr.Table.Columns.Contains("LMtitel2"))
                {
                    dr["LMtitel2"] = bube.buchtitel2;
                }
                if (dr.Table.Columns.Contains("LMBarcode"))
                {
                    dr["LMBarcode"] = bube.buchid;
                }
                if (dr.Table.Columns.Contains("ISBN"))
                {
                    dr["ISBN"] = bube.isbnnr;
                }
            }
        }

        /// <summary>
        /// Schulname is written even when item is null. The other columns are written without a
        /// Contains check, so the table must have all of them, otherwise the DataRow indexer throws
        /// ArgumentException.
        /// </summary>
        private void MappingLogBuchItem(est_Log item, DataRow nr)
        {
            nr["Schulname"] = b._Optionen.Schulname;
            if (item != null)
            {
                nr["LMBarcodeExemplar"] = item.exemplarid;
                // Both the time column and the date column receive the same full DateTime text;
                // the layout decides what is shown.
                nr["VorgangZeit"] = item.datum.ToString();
                nr["VorgangDatum"] = item.datum.ToString();
                nr["Vorgang"] = item.vorgang.ToString();
                nr["LMZustand_alt"] = item.zustandalt;
                nr["LMZustand_neu"] = item.zustandjetzt;
            }
        }

        /// <summary>
        /// Writes person fields into a log report row. Any exception, such as a missing column, is
        /// swallowed, so columns written before the failure stay filled and the rest stay empty.
        /// </summary>
        private static void MappingLogBuchPersonen(DataRow nr, Person pers)
        {
            try
            {
                if (pers != null)
                {
                    nr["SubjBarcode"] = pers.Id;
                    nr["SubjArt"] = pers.personArt.ToString();
                    nr["SubjNachname"] = pers.Name;
                    nr["SubjVorname"] = pers.Vorname;
                    nr["SubjOrt"] = pers.Ort;
                    // Street and house number are joined without a space, e.g. "Hauptstr" and "5"
                    // give "Hauptstr5"; the number also goes to its own column below.
                    nr["SubjStrasse"] = pers.Strasse + pers.HausNr;
                    nr["SubjPLZ"] = pers.PLZ;
                    nr["SubjHausnr"] = pers.HausNr;
                    nr["SubjGeschlecht"] = pers.Geschlecht;
                }
            }
            catch (Exception) { }
        }

        public System.Windows.Media.Imaging.BitmapImage ByteToBitmapSource(byte[] image)
        {
            return new System.Windows.Media.Imaging.BitmapImage();
        }

        /// <summary>
        /// Schools are loaded only for the ASV_IQES_Mvp3 host, and any other host gets an empty
        /// list. Any error aborts the loop and returns the schools read so far.
        /// </summary>
        public List<Schule> InitSchulen()
        {
            List<Schule> tmpList = new List<Schule>();
            if (b.db.m_HostAnwendung == HostProgramm.ASV_IQES_Mvp3)
            {
                try
                {
                    DataTable tmpData = b.db.getDB_SchulenASV();
                    foreach (DataRow adr in tmpData.Rows)
                    {
                        Schule tmpS = new Schule();
                        tmpS.Bezeichnung = adr["schulart_kurzform"].ToString();
                        tmpS.Id = adr["id"].ToString();
                        tmpS.Dienststellenname = adr["dienststellenname"].ToString();
                        tmpS.Logo = ByteToBitmapSource(adr["schullogo"] as byte[]);
                        tmpList.Add(tmpS);
                    }
                }
                catch (Exception) { }
            }
            return tmpList;
        }

        /// <summary>
        /// For the ASV_IQES_Mvp3 host it reads joined rows where SSid serves as both Id and
        /// SchuleSchuljahrId and id becomes SchuljahrId; any error there ends the loop and returns
        /// the years read so far. Other hosts read a simpler table and never return an empty list
        /// when that table is null.
        /// </summary>
        public List<Schuljahr> InitSchuljahr()
        {
            List<Schuljahr> tmpList = new List<Schuljahr>();
            if (b.db.m_HostAnwendung == HostProgramm.ASV_IQES_Mvp3)
            {
                try
                {
                    DataTable tmpData = b.db.getDB_Schuljahre();
                    foreach (DataRow sj in tmpData.Rows)
                    {
                        Schuljahr tmpSj = new Schuljahr();
                        tmpSj.Bezeichnung = sj["kurzform"].ToString();
                        tmpSj.Id = sj["SSid"].ToString();
                        tmpSj.SchuleSchuljahrId = sj["SSid"].ToString();
                        tmpSj.SchuleStammId = sj["schule_stamm_id"].ToString();
                        tmpSj.SchuljahrId = sj["id"].ToString();
                        tmpList.Add(tmpSj);
                    }
                }
                catch (Exception) { }
            }
            else
            {
                DataTable tmpData = b.db.getDB_Schuljahre();
                if (tmpData == null)
                {

                    if (tmpList.Count == 0)
                    {
                        // Fallback when no table is returned: one school year labelled with the
                        // current year number and Id "1", so callers always have a selectable
                        // year.
                        Schuljahr tmpSj = new Schuljahr();
                        tmpSj.Bezeichnung = DateTime.Now.Year.ToString();
                        tmpSj.Id = "1";
                        tmpList.Add(tmpSj);
                    }
                }
                else
                {
                    foreach (DataRow sj in tmpData.Rows)
                    {
                        Schuljahr tmpSj = new Schuljahr();
                        tmpSj.Bezeichnung = sj["schuljahr"].ToString();
                        // Tables without an id column use the label itself as Id, so the label
                        // must be unique for the years to stay apart.
                        if (tmpData.Columns.Contains("id"))
                        {
                            tmpSj.Id = sj["id"].ToString();
                        }
                        else
                        {
                            tmpSj.Id = tmpSj.Bezeichnung;
                        }
                        tmpList.Add(tmpSj);
                    }
                }
            }
            return tmpList;
        }

        /// <summary>
        /// The designer flag is set before the dispatch because the report engine reads it when the
        /// report runs. A null tmpDL clears the flag, and FindDruckliste shows its warning. The
        /// result is always true.
        /// </summary>
        public bool PrintDruckliste(DrucklistenVorschau tmpDL, InventoryBibliothek.InvBase tmpObj, MetaKlasse mk)
        {
            b.db.LLPrintManager.PrinterOrDesigner = tmpDL?.printWithDesigner ?? false;
            FindDruckliste(tmpDL, tmpObj, mk);
            return true;
        }

        /// <summary>
        /// Forces designer mode even when tmpDL is null, then runs the same dispatch; with a null
        /// tmpDL only the selection warning appears and the flag stays set to true.
        /// </summary>
        public bool DesignerDruckliste(DrucklistenVorschau tmpDL, InvBase tmpObj, MetaKlasse mk)
        {
            b.db.LLPrintManager.PrinterOrDesigner = true;
            FindDruckliste(tmpDL, tmpObj, mk);
            return true;
        }

        /// <summary>
        /// A null person is passed on as a null objSchueler, as is any result of
        /// ConvertSchuelerToSchueler for null input.
        /// </summary>
        public void PrintLogBuchGesamt(Person aktschueler, bool designer = false)
        {
            b.db.LLPrintManager.btnDLLogBuchGesamt(ConvertSchuelerToSchueler(aktschueler));
        }

        public void PrintLogBuchAktuell(Person aktschueler, bool designer = false)
        {
            // Same report and layout file as dispatch case 47, reached without the dispatch.
            b.db.LLPrintManager.btnDLLogBuch_Click(ConvertSchuelerToSchueler(aktschueler), "LogBuch.lst");
        }

        /// <summary>
        /// Forwards the log entry unchanged to the report manager.
        /// </summary>
        public void PrintHistoryExemplar(LogbuchEintrag le, bool designer = false) => b.db.LLPrintManager.btnDLLogBuchExemplarHistory(le);

        /// <summary>
        /// Same report as dispatch case 1, without going through the Id switch.
        /// </summary>
        public void PrintLernmittelScannerVorlage()
        {
            b.db.LLPrintManager.btnLehrmittelausgabe_Click();
        }

        /// <summary>
        /// Same report as dispatch case 2.
        /// </summary>
        public void PrintLernmittelScannerVorlageRueckgabe()
        {
            b.db.LLPrintManager.btnLehrmittelrueckgabe_Click();
        }

        /// <summary>
        /// Same report as dispatch case 3.
        /// </summary>
        public void PrintTestBarcodes()
        {
            b.db.LLPrintManager.btnTestBarcodes_Click();
        }

        /// <summary>
        /// Same report as dispatch case 4, but the caller supplies the list directly instead of
        /// through the delegate.
        /// </summary>
        public void PrintLernmittel(List<Lernmittel> dt)
        {
            b.db.LLPrintManager.btnLernmittel_Click(dt);
        }

        /// <summary>
        /// Same as case 5 but without the Schueler type check; any Person is passed on.
        /// </summary>
        public void PrintLeiheSchueler(Person pers) => b.db.LLPrintManager.btnDLLERNdSCh_Click(pers);

        public void PrintLeiheSchuelerEinerKlasse(InvBase KlaGruppe)
        {
            // The cast throws InvalidCastException if KlaGruppe is not a MetaKlasse; unlike case
            // 6, there is no type check and no warning here.
            b.db.LLPrintManager.btnDLAllLMdSchdKla_Click((MetaKlasse)KlaGruppe);
        }

        public void PrintLernmittelderKlasse(InvBase KlaGruppe)
        {
            // Same cast rule as PrintLeiheSchuelerEinerKlasse: the argument must be a MetaKlasse.
            b.db.LLPrintManager.btnDLLERNdKLA_Click((MetaKlasse)KlaGruppe);
        }

        public void PrintLernmittelStatistik(List<Lernmittel> list)
        {
            // Same report as dispatch case 10, with the list passed in directly.
            b.db.LLPrintManager.btnDLStatistik_Click(list);
        }

        public void PrintKlassenBarcode(InvBase aktKla)
        {
            // Passes the selection unconverted; the report manager receives it as InvBase.
            b.db.LLPrintManager.btnDLSchueler_Click(aktKla);
        }

        public void PrintMahnstufe(List<MahnwesenObj> listMahn, Person person, bool designer = false, string Filename = "")
        {
            // Filename defaults to an empty string and is handed to the report manager as given.
            b.db.LLPrintManager.btnPrintMahnstufe(listMahn, person, Filename);
        }

        public void PrintProtPerson(Person person, List<VorgangBuchenObj> listVorgang)
        {
            // Calls the same report-manager method as PrintProtPersonAuswahl, so both print the
            // same protocol.
            b.db.LLPrintManager.printProtPersonAuswahl(person, listVorgang);
        }

        public void PrintProtPersonAuswahl(Person person, List<VorgangBuchenObj> listVorgang)
        {
            b.db.LLPrintManager.printProtPersonAuswahl(person, listVorgang);
        }

        /// <summary>
        /// Only v == 1 opens Windows Explorer, on the Listen folder under the user application
        /// path; any other value does nothing. The path is concatenated directly, so m_USERAppPath
        /// must end with a separator.
        /// </summary>
        public void OpenExplorer(int v)
        {
            if (v == 1)
            {
                System.Diagnostics.Process.Start("explorer.exe", b.db.m_USERAppPath + "Listen");
            }
        }

        /// <summary>
        /// Builds the objSchueler the log reports expect from any Person, copying Id, Name and
        /// Vorname; a null person gives null.
        /// </summary>
        private objSchueler ConvertSchuelerToSchueler(Person aktschueler)
        {
            if (aktschueler != null)
            {
                objSchueler aNewSch = new objSchueler();
                aNewSch.ID = aktschueler.Id;
                aNewSch.Name = aktschueler.Name;
                aNewSch.Vorname = aktschueler.Vorname;
                // For a Person that is not a Schueler, the as-cast yields null and reading
                // KlassenKZ throws NullReferenceException; the catch leaves KlassenKZ at its
                // default so teachers and others still print.
                try
                {
                    Schueler s = aktschueler as Schueler;
                    aNewSch.KlassenKZ = s.KlassenKZ;
                }
                catch (Exception) { }
                aNewSch.Name = aktschueler.Name;
                return aNewSch;
            }
            return null;
        }

        /// <summary>
        /// Forwards to the report manager, as dispatch case 24 does.
        /// </summary>
        public void InventurShowUnSelected()
        {
            b.db.LLPrintManager.InventurShowUnSelected();
        }

        /// <summary>
        /// Forwards to the report manager, as dispatch case 23 does.
        /// </summary>
        public void InventurShowSelected()
        {
            b.db.LLPrintManager.InventurShowSelected();
        }

        public void PrintExmplarLabelSingle(Exemplar exmplar)
        {
            // exmplar must not be null; its IdExemplar is sent as a one-element label list.
            string[] tmpStr = new string[] { exmplar.IdExemplar };
            b.db.LLPrintManager.btnLMExemplare_Druck(tmpStr);
        }

        public void PrintExmplarLabelList(List<Exemplar> LExmplar, bool designer = false)
        {
            // The array has one slot per exemplar and keeps the list order; an empty list sends an
            // empty array, and a null list throws.
            string[] tmpStr = new string[LExmplar.Count];

            for (int i = 0; i < LExmplar.Count; i++)
            {
                tmpStr[i] = LExmplar[i].IdExemplar;
            }
            b.db.LLPrintManager.btnLMExemplare_Druck(tmpStr);
        }

        public void PrintGutschein(Person person, List<VorgangBuchenObj> listVorgang, bool designer = false)
        {
            // Sends the person and the booking list to the same report-manager method used by
            // PrintMahnung and the invoice methods below.
            b.db.LLPrintManager.printRNGPersonAuswahl(person, listVorgang);
        }

        public void PrintMahnung(Person person, List<VorgangBuchenObj> listVorgang, bool designer = false)
        {
            // Identical call to PrintGutschein; the report manager receives the same arguments.
            b.db.LLPrintManager.printRNGPersonAuswahl(person, listVorgang);
        }

        public bool DesignerDruckliste(DrucklistenVorschau tmpDL, Person tmpObj, MetaKlasse mk)
        {
            return false;
        }

        public void SetOptionen(OptionenObj opt)
        {
            // The options are stored before the plausibility step runs so that SetOptionenPlausi
            // works on the new values.
            b._Optionen = opt;
            b.SetOptionenPlausi();
        }

        public void PrintAusmusterSelection(System.Collections.IList listExemplareSelected, bool designer = false)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented vczut"), "");
        }

        public void PrintVerkaufteExemplare(List<LernmittelKlaSch> lks, bool designer = false)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented flf234zu"), "");
        }

        public void PrintRechnungVerkauf(Person person, List<VorgangBuchenObj> listVorgang, DrucklistenVorschau dlv, bool designer = false, bool bezahlt = false)
        {
            // Same report-manager call as PrintGutschein with the person and the booking list.
            b.db.LLPrintManager.printRNGPersonAuswahl(person, listVorgang);
        }

        public void PrintRechnungVerkaufBetrieb(Person person, List<VorgangBuchenObj> listVorgang, DrucklistenVorschau dlv, bool designer = false, bool bezahlt = false)
        {
            // Same report-manager call as PrintRechnungVerkauf.
            b.db.LLPrintManager.printRNGPersonAuswahl(person, listVorgang);
        }

        public void DL15LmSchSub(DrucklistenVorschau tmpDL, Lernmittel lm)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented kzuuot"), "");
        }

        public void PrintVerkaufteExemplare2(List<LernmittelKlaSch> lks, DrucklistenVorschau tmpDLV = null, bool designer = false)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented jzi345zri"), "");
        }

        public void PrintRechnung(Person person, List<VorgangBuchenObj> listVorgang, DrucklistenVorschau tmpDLV, bool designer = false, bool bezahlt = false)
        {
            // Same report-manager call as PrintGutschein.
            b.db.LLPrintManager.printRNGPersonAuswahl(person, listVorgang);
        }

        public List<est_Druckliste> GetDLVersionenThumbnailsAll()
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented dsfjztrd"), "");
            return null;
        }

        /// <summary>
        /// Lists report layouts from the Listen folder under the startup path as est_Druckliste
        /// entries with version 1, active, and the current time as creation time. An empty folder
        /// posts a warning but still returns an empty list; a missing folder makes
        /// Directory.GetFiles throw DirectoryNotFoundException out of this method.
        /// </summary>
        public List<est_Druckliste> GetDLVersionenAll()
        {
            var dateien = Directory.GetFiles(b._folderApplicationStartupPath + "\\Listen");
            if (dateien.Length == 0)
            {
                InfoMsg msg = new InfoMsg("Nichts gefunden unter:" + b._folderApplicationStartupPath + "\\Listen", DateTime.Now, enumErrorIcons.Warnung);
                _imr.SetInfoMessage(msg);
            }

            List<est_Druckliste> tmpListDLs = new List<est_Druckliste>();
            foreach (string Datei in dateien)
            {
                try
                {
                    // Contains checks the whole path, so a path with ".lst" or ".lbl" anywhere in
                    // it passes, not only matching extensions.
                    if (!Datei.Contains(".lst") && !Datei.Contains(".lbl"))
                        continue;
                    string[] tU = Datei.Split(new char[] { '\\' });
                    est_Druckliste tmpDl = new est_Druckliste();
                    tmpDl.version = 1;
                    tmpDl.beschreibung = Datei;
                    tmpDl.aktiv = true;
                    // The entry is added before filename and ending are set, so an exception in
                    // the following lines leaves a partly filled entry in the list while the error
                    // is only logged silently.
                    tmpListDLs.Add(tmpDl);
                    tmpDl.datumanlage = DateTime.Now;
                    tmpDl.filename = tU[tU.Length - 1];
                    string[] tDU = tU[tU.Length - 1].Split(new char[] { '.' });
                    // The ending is the second dot-separated part: "Leihliste.lst" gives "lst",
                    // but "a.b.lst" gives "b".
                    tmpDl.fileending = tDU[1];
                }
                catch (Exception ex)
                {
                    b.db.EM.ErrorHandlingSilent(ex, "");
                }
            }
            return tmpListDLs;
        }

        /// <summary>
        /// Returns the entries whose file name equals dlBezeichner exactly, e.g. "Leihliste.lst"
        /// matches that file while "Leihliste" matches nothing. The identifier "InventoryMenueVM"
        /// instead returns every file ending in lst or lbl; these comparisons are case-sensitive.
        /// Unlike the overload without a parameter there is no try block: a file name without a dot
        /// makes tDU[1] throw IndexOutOfRangeException out of the method.
        /// </summary>
        public List<est_Druckliste> GetDLVersionenAll(string dlBezeichner)
        {
            var dateien = Directory.GetFiles(b._folderApplicationStartupPath + "\\Listen");
            List<est_Druckliste> tmpListDLs = new List<est_Druckliste>();
            foreach (string Datei in dateien)
            {
                string[] tU = Datei.Split(new char[] { '\\' });
                est_Druckliste tmpDl = new est_Druckliste();
                tmpDl.version = 1;
                tmpDl.beschreibung = Datei;
                tmpDl.filename = tU[tU.Length - 1];
                string[] tDU = tU[tU.Length - 1].Split(new char[] { '.' });
                tmpDl.fileending = tDU[1];
                tmpDl.aktiv = true;
                tmpDl.datumanlage = DateTime.Now;
                if (tmpDl.filename == dlBezeichner || (dlBezeichner == "InventoryMenueVM" && (tmpDl.fileending == "lst" || tmpDl.fileending == "lbl")))
                {
                    tmpListDLs.Add(tmpDl);
                }
            }
            return tmpListDLs;
        }

        public est_Druckliste GetDLVersionenThumbnailsSingle(string ident)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented dstfj"), "");
            return null;
        }

        public List<DrucklistenVorschau> GetDrucklistenIconsDB()
        {
            // Only the first element of the picture provider's result is returned.
            return _servicePictureProvider.GetDrucklistenIcons()[0];
        }

        public byte[] GetDrucklisteFromDBThumb(string fileName)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented dssdfsfj"), "");
            return null;
        }

        public byte[] GetDrucklisteFromDBThumb(string fileName, int version)
        {
            b.db.EM.ErrorHandlingSilent(new Exception("Not Implemented dssxxdfsfj"), "");
            return null;
        }

        public void InventurShowAusgeliehenJN(bool ausgeliehenJN)
        {
        }

        public void InventurShowManualSelected(List<Entities.Exemplar> selection)
        {
        }

        public bool SetDrucklistenToAktivDeaktiv(est_Druckliste dl)
        {
            return false;
        }

        /// <summary>
        /// Reading the Listen folder first means a missing folder throws, is caught here and
        /// returns false without printing. Otherwise it returns what PrintDruckliste returns
        /// (always true), and any exception raised while printing also ends in false.
        /// </summary>
        public bool PrintDrucklistePre(DrucklistenVorschau tmpDL, InvBase pers, MetaKlasse mk)
        {
            try
            {
                var dateien = Directory.GetFiles(b._folderApplicationStartupPath + "\\Listen");
                return PrintDruckliste(tmpDL, pers, mk);
            }
            catch (Exception) { }
            return false;
        }
    }
}
