/*
 * Declares the printing of lists and forms: print lists (Druckliste) for a person and class,
 * reminders, sold copies, inventory views, labels, logbooks and title lists, plus managing stored
 * print-list versions. Many print calls take a designer flag that defaults to false. The three
 * Func properties let the caller supply title, copy and package lists to the service.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IPrintService
    {
        /// <summary>
        /// PrintDruckliste and PrintDrucklistePre take the same preview, the person as InvBase, and
        /// the class.
        /// </summary>
        bool PrintDruckliste(Entities.DrucklistenVorschau tmpDL, InventoryBibliothek.InvBase pers, Entities.MetaKlasse mk);
        bool PrintDrucklistePre(Entities.DrucklistenVorschau tmpDL, InventoryBibliothek.InvBase pers, Entities.MetaKlasse mk);
        void PrintMahnstufe(List<Entities.MahnwesenObj> listMahn, Entities.Person person, bool designer = false, string Filename = "");
        /// <summary>
        /// Print-list versions are read all at once or filtered by a name string;
        /// SetDrucklistenToAktivDeaktiv switches one entry.
        /// </summary>
        List<EFEntities.est_Druckliste> GetDLVersionenAll();
        void InventurShowAusgeliehenJN(bool ausgeliehenJN);
        void PrintVerkaufteExemplare(List<Entities.LernmittelKlaSch> lks, bool designer = false);
        void PrintVerkaufteExemplare2(List<Entities.LernmittelKlaSch> lks, Entities.DrucklistenVorschau tmpDLV = null, bool designer = false);
        string AktuellesSchuljahr { get; set; }
        byte[] GetDrucklisteFromDBThumb(string fileName, int version);
        List<Entities.DrucklistenVorschau> GetDrucklistenIconsDB();
        List<InventoryBibliothek.Schule> InitSchulen();
        List<InventoryBibliothek.Schuljahr> InitSchuljahr();
        void InventurShowManualSelected(List<Entities.Exemplar> selection);
        void InventurShowSelected();
        void InventurShowUnSelected();
        void OpenExplorer(int v);
        /// <summary>
        /// Takes a non-generic IList of selected copies, unlike the typed lists elsewhere.
        /// </summary>
        void PrintAusmusterSelection(System.Collections.IList listExemplareSelected, bool designer = false);
        void PrintHistoryExemplar(Entities.LogbuchEintrag le, bool designer = false);
        void PrintLernmittel(List<Entities.Lernmittel> dt);
        void PrintLernmittelScannerVorlage();
        void PrintLogBuchAktuell(Entities.Person aktSchueler, bool designer = false);
        void PrintLogBuchGesamt(Entities.Person aktSchueler, bool designer = false);
        bool SetDrucklistenToAktivDeaktiv(EFEntities.est_Druckliste dl);
        void SetOptionen(InventoryBibliothek.OptionenObj opt);
        Func<List<Entities.Lernmittel>> funcGetLernmittelDruckliste { get; set; }
        /// <summary>
        /// Maps a person to the copies to print for that person.
        /// </summary>
        Func<Entities.Person, List<Entities.Exemplar>> funcGetListExemplareDruck { get; set; }
        Func<List<Entities.Paket>> funcGetPaketeDruckliste { get; set; }
        List<EFEntities.est_Druckliste> GetDLVersionenAll(string dlBezeichner);
        void PrintExmplarLabelList(List<Entities.Exemplar> exemplare, bool designer = false);
    }
}
