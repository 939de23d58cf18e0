namespace InventoryBibliothek
{
    /// <summary>
    /// Condition of a copy, stored as its integer in est_exemplar/est_log, so the numbers must stay.
    /// The legacy tables store one letter (see helpers.ConvertZustandZuChar): spellings that the
    /// callers map to the same letter are the same state.
    /// </summary>
    public enum enumLernmittelZustand
    {
        neu = 0,
        sehrGut = 1,
        gut = 2,
        mittel = 3,
        schlecht = 4,
        sehrSchlecht = 5,
        unbekannt = 6,
        unzureichend = 7,
        reserviert = 8,
        ausgeliehen = 9,
        ersatz_vorhanden = 10,
        gesperrt_beschaedigt_entsorgen = 11,
        gesperrt_verwaltungsbeschluss = 12,
        verkauft_an_schüler = 13,
        vormerken = 14,
        vorgemerkt = 15,
        aussortiert = 16,
        nichtvorhanden = 17,
        bt_1_verschwunden = 18,
        Entsorgt = 19,
        OK = 20,
        Zustand_OHNE = 21,
        Einwandfrei = 22,
        Unbrauchbar = 23,
        DefektMaterial = 24,
        GutGebraucht = 25,
        Guenstig = 26,
        Geloescht = 27,
        Neuwertig = 28,
        Bestandsbuch = 29,

        // same states, other spellings (letters N, G, M, S, U, Z)
        Neu = neu, New = neu,
        verygood = sehrGut,
        Gut = gut, good = gut, Gebraucht = gut,
        Mittel = mittel, medium = mittel, Normal = mittel, Mangelexemplar = mittel,
        Schlecht = schlecht, bad = schlecht,
        verybad = sehrSchlecht,
        Unbekannt = unbekannt, Unknown = unbekannt, Nicht_bekannt = unbekannt, Unbestimmt = unbekannt,
        Unzureichend = unzureichend, insufficient = unzureichend, Zerlesen = unzureichend, Zerrissen = unzureichend,
    }

    /// <summary>
    /// Condition chosen for a whole scan booking: keep each copy's own or set one.
    /// </summary>
    public enum enumLernmittelZustandScan
    {
        Unveraendert = 0,
        Reserviert = 1,
    }

    public enum enumStatusZustand
    {
        notChanged = 0,
    }

    /// <summary>
    /// Kind of a scanner/mobile booking. The scanner file writes ausgabe, kauf, ruecknahme; the
    /// other spellings are the same bookings.
    /// </summary>
    public enum VorgangAusgabeScanner
    {
        Ausgabe = 0,
        Ruecknahme = 1,
        Verkauf = 2,
        Verschwunden = 3,

        Ausgeben = Ausgabe, Verleih = Ausgabe,
        Rücknahme = Ruecknahme, Rückgabe = Ruecknahme, Retoure = Ruecknahme,
        Kauf = Verkauf, verkauft = Verkauf,
        Verlust = Verschwunden,
    }

    /// <summary>
    /// Kind of a booking in the legacy BU_LOG table (written as one letter by the VB library).
    /// </summary>
    public enum VorgangLMVergabe
    {
        NoEntry = 0,
        Paket,
        SingleReturn,
        unknown,
        Umkonfigurierung,
        PaketRückgabe,
        pauschale_Rueckgabe,
        Verkauft,
        verschwunden,
        gelöscht,
        Praktikant_geloescht,
        Ruckgabe_Vorgang_wg_MW_Abgeschlossen,
        Ruckgabe_Vorgang_wg_Verkauf_Abgeschlossen,
        Ruckgabe_Vorgang_wg_Verloren,

        Ausgabe = NoEntry, Ausgeben = NoEntry,
        Rueckgabe = SingleReturn, Zurücknehmen = SingleReturn,
        RueckgabePauschal = pauschale_Rueckgabe,
        LMgeloescht = gelöscht,
        Verloren = verschwunden,
    }

    public enum enumErrorIcons
    {
        Info = 0,
        Warnung,
        Error,
        OK,
        Accept,
        InfoAccept,
        Add,
        Remove,
        Refresh,
        Input,
        Output,
        Zugang,
        Abgang,
        gelb,
        missingLM,
        removeedLM,
        scannerCodeIn,
        scannerCodeOut,
        Hinweis,
        TEXT_INFORMATION,

        Information = Info, INFORMATION = Info,
        Warning = Warnung, WARNING = Warnung, Warn = Warnung,
        ERROR = Error, Fehler = Error,
        Done = OK, Success = OK,
    }

    public enum enumDrucklisteKategorie
    {
        Ausgabe = 0,
        Bestellung,
        Einstellung,
        EtikettDrucken,
        Extra,
        Gast,
        Inventarliste,
        Jahrgangsstufe,
        Klasse,
        Lerngruppenbildung,
        Lernmittel,
        LernmittelPakete,
        Logbuch,
        NurSchueler,
        Pakete,
        Raum,
        Rechnung,
        Schueler,
        Schulabgang,
        Schuljahreswechsel,
        Sortierung,
        automatisch,
        Schuljahresneuanfang,

        Klassen = Klasse,
    }

    public enum enumDrucklisteBedarfNav
    {
        Keine = 0,
        Einfach,
        Verschachtelt,
        Kategorien,
        Klasse,
        PersonKlasseSep,
        IPad,

        noBedarf = Keine, False = Keine, True = Einfach,
    }

    public enum DruckListenNamen
    {
        LernmittelsListe = 0,
        Mahnung,
        MahnungSchuelerVerkauf,
        PrintProtPerson,
        Rechnung,
        RechnungVerkauf,
        RechnungVerkaufBetrieb,
        Scanliste,
        alleLernmitteldesSchuelers,

        alleLernmittelesSchuelers = alleLernmitteldesSchuelers,
    }

    public enum enumMahnwesenStatusFinishVorgang
    {
        Rueckgabe = 0,
        Verkauf,
        Verschwunden,
        Ausmustern,
        Umgebucht,
        ZurückInsLager,
        SonstigenGrund,
        loeschen,
        vernichtet,
        NurVorgangLMDeleteAktiv,
        BuchVerkauft_CloseVorgangDelete,
        BuchVerloren_CloseVorgangLostBook,
        WennNichtZurueckggegeben_CloseVorgang,
    }

    public enum enumLernmittelStatus
    {
        vorhanden = 0,
        ausgeliehen,
        verkauft,
        verschwunden,
        inInventur,
        Abgegeben,

        inBesta = vorhanden, verliehen = ausgeliehen, vermisst = verschwunden,
    }

    public enum enumPersonStatus
    {
        aktiv = 0,
        neuaufnahme,
        abgaenger,
        abschluss,
        beurlaubt,
        @extern,
        warteliste,
    }

    public enum UserMandantenRights
    {
        none = 0,
        user,
        admin,
        superuser,
    }

    /// <summary>
    /// Role idents stored in est_User_Role.roleident (3..7 as the code gates on them).
    /// </summary>
    public enum enuRoles
    {
        viewPersonalInfo = 1,
        allowUsage = 2,
        allowAdministration = 3,
        allowMahnwesen = 4,
        allowOptionen = 5,
        allowDatenbank = 6,
        allowLogIn = 7,
    }

    public enum eRoles
    {
        maha = enuRoles.allowMahnwesen,
        devadm = 13, // users.ebenen.allowDesigner
    }

    public enum PrintValues
    {
        Inventur_Ausgeliehen = 0,
        Liste_LogBuch,
    }

    public enum InventoryPrintJobs
    {
        eNone = 0,
    }

    public enum InventoryFunktionen
    {
        Start = 0,
        Bestand,
        BESTANDEXEMPLARE,
        BESTANDEXEMPLARE2,
        BESTANDEXEMPLARE3,
        Bestandupdate,
        BuchungenVergaben,
        CONFIGDB,
        Dokumente,
        DownloadundDokumente,
        DruckenDateiAusgabe,
        Drucklisten,
        DrucklistenDB,
        Einbuchen,
        ExemplarHistory,
        Exemplarverwaltung,
        Gruppen,
        ImportExport,
        Inventur,
        Logbuch,
        Mahnwesen,
        MWNEUEGRUPPE,
        MWNEUEPAKET,
        MahnMail,
        Mahnung,
        MausAusleihen,
        NEUExemplare,
        OPTIONEN,
        Optionenverwalten,
        Orte,
        Ortsverwaltung,
        Pakete,
        PaketePaketieren,
        Personensuche,
        SELECTLMORPAK,
        SELECTPAKETE,
        Suchen,
        Verkaufteexemplare,
        neuerOrt,
        neuesLmForPaket,
        transferVorgang,
        Ausgemustert,
        MAHNWESEN = Mahnwesen,
    }

    /// <summary>
    /// Picture numbers for PictureProvider.LoadBU_MOBILVorgangPicture: 1 export, 2 import.
    /// </summary>
    public static class VorgangMobil
    {
        public const int Ausgehend = 1;
        public const int Eingehend = 2;
    }
}
