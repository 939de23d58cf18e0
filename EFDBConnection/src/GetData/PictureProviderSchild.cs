/*
 * Supplies the images of a WPF inventory application: Lernmittel pictures, student photos, status
 * icons and the preview tiles of the print lists. Lernmittel pictures live in two stores, JPEG
 * files under the configured folderPicturesLM directory and est_Picture rows in the BU_Picture
 * table of ModelDBInventory. GetImageLernmittel reads the table first. On a miss it reads the file
 * and writes it back into the table, so later calls are served from the database. Byte arrays of
 * exactly 69714 bytes are refused on save, and stored rows of that length are deleted on read when
 * byte 39 is 14. Failures are either reported to the user through the IInfoMsgRepository or only
 * logged, and most image getters fall back to a bundled placeholder instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Entities;
using InventoryBibliothek;
using InterfacesService;
using System.Windows.Media.Imaging;
using log4net;
using EFEntities;
using System.IO;
using System.Windows.Forms;
using System.Reflection;
using System.Drawing.Imaging;
using Business;
using System.Runtime.InteropServices;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Each database access opens and disposes its own context, so the only state kept between
    /// calls is the lazily built icon cache below.
    /// </summary>
    public class PictureProviderSchild : IPictureProvider
    {
        #region Fields
        /// <summary>
        /// Icons that GetErrorIcons builds on first request and then hands out again; acceptSmall
        /// serves both the OK and the Info case, while inputSmall and outputSmall hold the Input
        /// and Output resources.
        /// </summary>
        BitmapImage deleteSmall, removeSmall, inputSmall, outputSmall, acceptSmall;
        /// <summary>
        /// Supplies folderPicturesLM and folderPicturesPerson. Several methods append file names to
        /// these by plain string concatenation, so the folders must end with a path separator for
        /// those files to land inside them.
        /// </summary>
        private readonly ConfigurationDatabase _configurationDatabase;
        /// <summary>
        /// Receives user-facing error messages, always with the Fehler icon, from the methods that
        /// report failures instead of only logging them.
        /// </summary>
        private IInfoMsgRepository _imr;
        #endregion

        #region constructor
        /// <summary>
        /// log4net logger named after this class, used where a failure is only written to the log
        /// and the caller gets a fallback value.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Declares the gdi32 DeleteObject function, which frees a GDI object handle such as an
        /// HBITMAP and returns false for an invalid handle.
        /// </summary>
        [DllImport("gdi32.dll")]
        public static extern bool DeleteObject(IntPtr hObject);
        /// <summary>
        /// Stores both dependencies without checks; a null repository only shows up when a caught
        /// exception is reported through it.
        /// </summary>
        public PictureProviderSchild(ConfigurationDatabase cd, IInfoMsgRepository imr)
        {
            _imr = imr; _configurationDatabase = cd;
        }
       /// <summary>
       /// Kopiert das Bild aus filePathname ins Verzeichnis der Lernmittelbilder
       /// Dateiname ist der LernmittelIsbn
       /// </summary>
       /// <param name="filePathname"></param>
       /// <returns></returns>
        public bool CopyImageLernmittel(string filePathname)
        {
            // Any exception, including the NullReferenceException from splitting a null path, is
            // reported to the user and turns into false.
            try
            {
                // LoadPictureFromFile returns null only when loading threw; an empty path yields
                // the delete icon, which passes this check.
                BitmapImage bitmap = LoadPictureFromFile(filePathname);
                if (bitmap != null)
                {
                    // The target name is the last backslash-separated segment with every ".jpg"
                    // removed, case-sensitively: C:\Bilder\3123456789.jpg becomes 3123456789, but
                    // a.JPG stays a.JPG and is saved as a.JPG.jpg.
                    string[] myfile = filePathname.Split('\\');
                    string myInvItemDescription = myfile[myfile.Length - 1];
                    myInvItemDescription = myInvItemDescription.Replace(".jpg", "");
                    // When nothing is left of the name, for instance for an empty path, no file is
                    // written and control falls through to return true.
                    if (myInvItemDescription != String.Empty)
                    {
                        // The result is that of SaveImageLernmittel, which re-encodes the decoded
                        // image as JPEG rather than copying the source bytes.
                        return SaveImageLernmittel(bitmap, myInvItemDescription);
                    }
                }
                else
                    return false;
            }
            catch (Exception ex) {

                _imr.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Fehler)); return false;
            }
            return true;
        }

        /// <summary>
        /// Removes a Lernmittel picture from both stores: the JPEG file in folderPicturesLM and
        /// every BU_Picture row whose filename equals the id, whatever its beschreibung.
        /// </summary>
        public void DeleteImageLernmittel(string lernmittelId)
        {
            try
            {
                // File.Delete does not throw when the file is absent, but it does throw for a
                // missing folder; the exception then skips the database block, so the rows stay.
                File.Delete(Path.Combine(_configurationDatabase.folderPicturesLM, lernmittelId + ".jpg"));

                using (ModelDBInventory DbContext = new ModelDBInventory())
                {
                    // Materialised with ToList so the rows are removed after the query has
                    // finished enumerating.
                    var efpic = DbContext.BU_Picture.Where(s => s.filename == lernmittelId).ToList();
                    if (efpic.Count > 0)
                    {
                        foreach (var item in efpic)
                        {
                            // Remove from Source Collection  
                            DbContext.BU_Picture.Remove(item);
                            // Saves after each removal, so a failure midway leaves the earlier
                            // rows already deleted.
                            DbContext.SaveChanges();
                        }
                    }
                }

            } catch (Exception ex) {

                // Errors are only reported and the method returns normally, so callers cannot tell
                // whether the deletion took place.
                _imr.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Fehler));
            }
        }



        /// <summary>
        /// Builds the catalogue of print list and label templates shown as preview tiles. Each
        /// DrucklistenVorschau gets the id passed to its constructor, an icon converted from
        /// Resource1, a caption, the template path below Listen\ with its file name, a tooltip and
        /// a Kategorie. Nothing is cached: every call converts all icons again and returns new
        /// objects.
        /// </summary>
        public List<List<DrucklistenVorschau>> GetDrucklistenIcons()
        {
            // The outer list always holds exactly one inner list.
            var result = new List<List<DrucklistenVorschau>>();
            // The order of the Add calls only matters within one Kategorie; see the sort at the
            // end.
            var liste = new List<DrucklistenVorschau>();


            // 1 Befehlstableau (LM (.lst) / Pakete ({positions}))       
            DrucklistenVorschau info = new DrucklistenVorschau(1);
            // Icons are shared in places: dl1 also serves entry 50, dl23 serves 23 and 24, dl28
            // serves 30, 31 and 34, and dl32 serves 32 and 35.
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            info.Description = "Befehlstableau Ausgabe";
            info.RelativPath = @"Listen\Befehlstableau Lehrmittelausgabe.lst";
            info.FileName = "Befehlstableau Lehrmittelausgabe.lst";
            info.DescriptionTooltip = "";
            // Kategorie decides where the tile ends up after the final descending sort, so
            // changing it moves the entry.
            info.Kategorie = enumDrucklisteKategorie.Schueler;
            liste.Add(info);


            //  2 Befehlstableau (LM (.lst) / Pakete ({positions}))       
            info = new DrucklistenVorschau(2);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl2);
            info.Description = "Befehlstableau Rückgabe";
            info.RelativPath = @"Listen\Befehlstableau Lehrmittelrückgabe.lst";
            info.FileName = "Befehlstableau Lehrmittelrückgabe.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Schueler;
            liste.Add(info);

            // 3 Scanner Codierung
            info = new DrucklistenVorschau(3);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl3);
            info.Description = "Scanner-Codierungstest";
            info.FileName = "Scanner Codierung.lst";
            info.RelativPath = @"Listen\Scanner Codierung.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Schueler;
            liste.Add(info);

            //  4 Lernmittel Übersicht
            info = new DrucklistenVorschau(4);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl4);
            info.Description = "Lernmittel Übersicht (Auswahl)";
            // Lernmittel.lst is also the template of entries 23 and 24, so the file alone does not
            // identify an entry; those differ only by id, caption and category.
            info.RelativPath = @"Listen\Lernmittel.lst";
            info.FileName = "Lernmittel.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  5 alle ausgegebenen LM am Schüler 
            info = new DrucklistenVorschau(5);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl5);
            info.Description = "Schüler mit seinen Lernmitteln";
            info.RelativPath = @"Listen\alleLernmitteldesSchuelers.lst";
            info.FileName = "alleLernmitteldesSchuelers.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            liste.Add(info);

            //  7 alle an der Schule ausgegebenen LM der Klasse 
            info = new DrucklistenVorschau(7);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl7);
            info.Description = "Die in der Klasse vergebenen Lernmittel";
            info.RelativPath = @"Listen\alleLernmittelderKlasse.lst";
            info.FileName = "alleLernmittelderKlasse.lst";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            info.DescriptionTooltip = "Alle Lernmittel die an Personen der Klasse verliehen sind";
            liste.Add(info);

            //  8 alle Labels wobei Etikettendruck = True 
            info = new DrucklistenVorschau(8);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl8);
            info.Description = "Etiketten des Lernmittels (alle)";
            // Entry 22 points at the same LabelLernmittel.lbl; only the id and the texts
            // distinguish all labels from the ones not yet printed.
            info.RelativPath = @"Listen\LabelLernmittel.lbl";
            info.FileName = "LabelLernmittel.lbl";
            info.DescriptionTooltip = "Alle Exemplare mit Etikettendruck = J/N";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);

            //  22 alle Labels wobei Etikettendruck = True und noch nicht gedruckt werden 
            info = new DrucklistenVorschau(22);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl22);
            info.Description = "Etiketten ungedruckt(neu hinzugefügte)";
            info.RelativPath = @"Listen\LabelLernmittel.lbl";
            info.FileName = "LabelLernmittel.lbl";
            info.DescriptionTooltip = "Nur die bislang noch nicht gedruckten Etiketten";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);

            //  9 alle an den Lehrer ausgegebenen LM
            info = new DrucklistenVorschau(9);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl9);
            info.Description = "Lehrer mit Lernmitteln";
            info.RelativPath = @"Listen\alleLernmitteldesLehrers.lst";
            info.FileName = "alleLernmitteldesLehrers.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            liste.Add(info);

            //  10 Statistik zu den LM
            info = new DrucklistenVorschau(10);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl10);
            info.Description = "Statistik Lernmittel";
            info.RelativPath = @"Listen\alleLernmittelStatistik.lst";
            info.FileName = "alleLernmittelStatistik.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  11 Logbuch LM
            info = new DrucklistenVorschau(11);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl11);
            info.Description = "Logbuch Lernmittel";
            info.RelativPath = @"Listen\LogBuchLM.lst";
            info.FileName = "LogBuchLM.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  12 Klassenliste + Schüler
            info = new DrucklistenVorschau(12);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl12);
            info.Description = "Klasse mit Schülern";
            info.RelativPath = @"Listen\Schueler.lst";
            info.FileName = "Schueler.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            liste.Add(info);

            //  14 ausgegebene Pakete (Übersicht)
            info = new DrucklistenVorschau(14);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl14);
            info.Description = "Pakete";
            info.RelativPath = @"Listen\Pakete.lst";
            info.FileName = "Pakete.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);

            //  18 Listen am Schüler (Kaufliste)
            info = new DrucklistenVorschau(18);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl18);
            info.Description = "Kaufliste";
            info.RelativPath = @"Listen\KauflisteSchueler.lst";
            info.FileName = "KauflisteSchueler.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  19 Listen am Schüler (Leihliste)
            info = new DrucklistenVorschau(19);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl19);
            info.Description = "Leihliste";
            info.RelativPath = @"Listen\LeihlisteSchueler.lst";
            info.FileName = "LeihlisteSchueler.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  20 Listen am Schüler (Gutscheinliste)
            info = new DrucklistenVorschau(20);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl20);
            info.Description = "Gutscheinliste";
            info.RelativPath = @"Listen\GutscheinlisteSchueler.lst";
            info.FileName = "GutscheinlisteSchueler.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);


            //  29 Listen am Schüler (Mahnung)
            info = new DrucklistenVorschau(29);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl29);
            info.Description = "Mahnung";
            info.RelativPath = @"Listen\MahnungSchueler.lst";
            info.FileName = "MahnungSchueler.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  16 Klassenliste + Schüler + LM (alle LM mit Kurzangaben)
            info = new DrucklistenVorschau(16);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl16);
            info.Description = "Klasse mit Schülern mit Lernmitteln";
            info.RelativPath = @"Listen\alleLernmitteldesSchuelers3.lst";
            info.FileName = "alleLernmitteldesSchuelers3.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            liste.Add(info);

            //  21 Klassenliste + Schüler + LM (Einzelblatt)
            info = new DrucklistenVorschau(21);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl21);
            info.Description = "Klasse mit Schülern mit Lernmittel Einzelblatt";
            info.RelativPath = @"Listen\alleLernmitteldesSchuelersUndPaket.lst";
            info.FileName = "alleLernmitteldesSchuelersUndPaket.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            liste.Add(info);


            //23 Inventur LM
            info = new DrucklistenVorschau(23);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl23);
            info.Description = "Inventur markiert";
            info.RelativPath = @"Listen\Lernmittel.lst";
            info.FileName = "Lernmittel.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);
            //24 Inventur LM
            info = new DrucklistenVorschau(24);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl23);
            info.Description = "Inventur nicht markiert";
            info.RelativPath = @"Listen\Lernmittel.lst";
            info.FileName = "Lernmittel.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);

            //  15 Klassenliste + Schüler + LM + wen LM an wen ausgegeben
            info = new DrucklistenVorschau(15);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl15);
            info.Description = "Lernmittel mit allen Leihnehmern";
            info.RelativPath = @"Listen\AusgegebenesLManSchuelerKlasse.lst";
            info.FileName = "AusgegebenesLManSchuelerKlasse.lst";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            liste.Add(info);

            // etiketten drucken //


            // 24 Ausweis außen
            info = new DrucklistenVorschau(26);
            // This entry carries id 26 and the icon dl24; ids and icon numbers do not have to
            // match, and the next two entries follow the same pattern with 27/dl25 and 28/dl26.
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl24);
            info.Description = "Ausweis außen";
            info.RelativPath = @"Listen\SchuelerAusweisAusen.lbl";
            info.FileName = "SchuelerAusweisAusen.lbl";
            info.DescriptionTooltip = "";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);

            //  25 Ausweis innen
            info = new DrucklistenVorschau(27);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl25);
            info.Description = "Ausweis innen";
            info.RelativPath = @"Listen\SchuelerAusweisInnen.lbl";
            info.FileName = "SchuelerAusweisInnen.lbl";
            info.DescriptionTooltip = "Schüler Ausweis Innenseite";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);



            //  26 Ausweis id und schuljahr
            info = new DrucklistenVorschau(28);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl26);
            info.Description = "Ausweis Id vorne";
            info.RelativPath = @"Listen\SchuelerAusweisIdVorne.lbl";
            info.FileName = "SchuelerAusweisIdVorne.lbl";
            info.DescriptionTooltip = "Schülerausweis Id";
            info.Kategorie = enumDrucklisteKategorie.EtikettDrucken;
            liste.Add(info);

            //  30 Liste allerverkauftenLM
            info = new DrucklistenVorschau(30);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl28);
            info.Description = "Verkaufte Lernmittel";
            info.RelativPath = @"Listen\alleLernmittelVerkauft.lst";
            info.FileName = "alleLernmittelVerkauft.lst";
            info.DescriptionTooltip = "Liste aller verkauften Lernmittel";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  31 Liste aller verschwundenen LM
            info = new DrucklistenVorschau(31);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl28);
            info.Description = "Verschwundene Lernmittel";
            info.FileName = "alleLernmittelVerschwunden.lst";
            info.RelativPath = @"Listen\alleLernmittelVerschwunden.lst";
            info.DescriptionTooltip = "Liste aller verschwundenen Lernmittel";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  34 Liste aller Ausgemustert
            info = new DrucklistenVorschau(34);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl28);
            info.Description = "Ausgemusterte Lernmittel";
            info.FileName = "alleLernmittelAusgemustert.lst";
            info.RelativPath = @"Listen\alleLernmittelAusgemustert.lst";
            info.DescriptionTooltip = "Liste aller ausgemusterten Lernmittel";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  32 Haftscheine
            info = new DrucklistenVorschau(32);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl32);
            info.Description = "Haftschein";
            info.RelativPath = @"Listen\Haftschein.lst";
            info.FileName = "Haftschein.lst";
            info.DescriptionTooltip = "Haftschein Schüler für Lernmittel";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);


            //  35 Rechnung
            info = new DrucklistenVorschau(35);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl32);
            info.Description = "Rechnung";
            info.RelativPath = @"Listen\RechnungPerson.lst";
            info.FileName = "RechnungPerson.lst";
            info.DescriptionTooltip = "Rechnungsvorlage für Personen";
            info.Kategorie = enumDrucklisteKategorie.Lernmittel;
            liste.Add(info);

            //  50 Rückgabe iPad
            info = new DrucklistenVorschau(50);
            info.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            info.Description = "IPad Rückgabe";
            info.RelativPath = @"Listen\IPadrueckgabe.lst";
            info.FileName = "IPadrueckgabe.lst";
            info.DescriptionTooltip = "Rückgabeformular für elektronische Geräte welche der Schüler unterzeichnet";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            // BedarfNav is set only on entries 50 and 51; every other entry keeps the property's
            // default value.
            info.BedarfNav = enumDrucklisteBedarfNav.IPad;
            liste.Add(info);

            //  51 iPad-QR-Code
            info = new DrucklistenVorschau(51);
            // Unlike every other entry, this icon goes through ConvertByteArrayToBitmapImage
            // instead of Bitmap2BitmapImage.
            info.Picture = InventoryBibliothek.helpers.ConvertByteArrayToBitmapImage(Resource1.dl51);
            info.Description = "Schülerliste QR-Code";
            info.RelativPath = @"Listen\SchuelerQR.lst";
            info.FileName = "SchuelerQR.lst";
            info.DescriptionTooltip = "Liste für Schüler mit QR-Code(2-D) für Handyscan";
            info.Kategorie = enumDrucklisteKategorie.NurSchueler;
            info.BedarfNav = enumDrucklisteBedarfNav.IPad;
            liste.Add(info);


            // OrderByDescending is a stable sort. Entries are grouped by descending Kategorie
            // value and keep their insertion order within a group, so 1, 2 and 3 stay in that
            // order among the Schueler entries.
            result.Add(liste.OrderByDescending(s => s.Kategorie).ToList());

            return result;
        }

        /// <summary>
        /// Maps a message severity to its small icon. Each BitmapImage is created once, and later
        /// calls get the same instance; the Info case checks and fills the same acceptSmall field
        /// as OK.
        /// </summary>
        public BitmapImage GetErrorIcons(enumErrorIcons ErrorIcons)
        {
            switch (ErrorIcons)
            {
                case enumErrorIcons.Fehler:
                    if (deleteSmall == null) deleteSmall = helpers.Bitmap2BitmapImage(Resource1.delete_small); ;
                    return deleteSmall;
                case enumErrorIcons.Warnung:
                    if (removeSmall == null) removeSmall = helpers.Bitmap2BitmapImage(Resource1.remove_small); ;
                    return removeSmall;
                case enumErrorIcons.OK:
                    if (acceptSmall == null) acceptSmall = helpers.Bitmap2BitmapImage(Resource1.accept_small); ;
                    return acceptSmall;
                case enumErrorIcons.Zugang:
                    if (inputSmall == null) inputSmall = helpers.Bitmap2BitmapImage(Resource1.Input); ;
                    return inputSmall;
                case enumErrorIcons.Abgang:
                    if (outputSmall == null) outputSmall = helpers.Bitmap2BitmapImage(Resource1.Output); ;
                    return outputSmall;
                case enumErrorIcons.Info:
                    if (acceptSmall == null) acceptSmall = helpers.Bitmap2BitmapImage(Resource1.accept_small); ;
                    return acceptSmall;
                // Any value not listed, including a cast number outside the enum, yields null, so
                // callers must cope with a missing icon.
                default: return null;
            }
        }


        /// <summary>
        /// Liefert kein Lehrerbild
        /// </summary>
        /// <param name="lehrerId"></param>
        /// <returns></returns>
        public BitmapImage GetImageLehrer(string lehrerId)
        {
            // Returns null for every id, so callers must supply a teacher picture themselves;
            // LoadDefaultLehrerPicture is not used here.
            return null;
        }

        /// <summary>
        /// Sucht das Bild zur übergebenen ISBN zuerst in der DB, dann im Bildverzeichnis. Sonst wird das Standardbild zurückgegeben
        /// </summary>
        /// <param name="isbn"></param>
        /// <returns></returns>
        public BitmapImage GetImageLernmittel(string isbn)
        {
            // Lookup order is database row, then file, then the bundled Lernm3 placeholder. Any
            // exception is logged and ends in the placeholder, so nothing is thrown to the caller.
            try
            {
                // A null or empty isbn skips every lookup and falls through to the placeholder
                // after the catch.
                if (!string.IsNullOrEmpty(isbn))
                {
                    // The database is searched with the isbn exactly as given, while the file name
                    // below first goes through helpers.ClearISBN.
                    var lhbitmap = this.LoadPictureFromDB(isbn);
                    if (lhbitmap != null)
                    {
                        return lhbitmap;
                    }
                    else
                    {
                        // Path.Combine inserts a separator when folderPicturesLM lacks one, unlike
                        // the plain concatenation in GetImageLernmittelFromTmp and
                        // SaveImageLernmittel.
                        var myPath = Path.Combine(_configurationDatabase.folderPicturesLM, helpers.ClearISBN(isbn) + ".jpg");
                        if (File.Exists(myPath)) 
                        {
                            var bi = LoadPictureFromFile(myPath);
                            // A null here means the file exists but failed to load.
                            if (bi == null) return LoadDefaultLMPicture();
                            // Stores the file image in BU_Picture under the raw isbn with
                            // beschreibung "LM", so the next call is served by LoadPictureFromDB.
                            // A failed insert is only logged, and the loaded picture is still
                            // returned.
                            try { SaveImageLernmittelToDB(bi, isbn, "LM"); } catch (Exception ex) { log.Error(ex); }
                            return bi;
                        }
                        else
                        {
                            return LoadDefaultLMPicture();
                        }
                    }
                }
            }
            catch (Exception ex) { log.Error(ex); } return LoadDefaultLMPicture();
        }

        /// <summary>
        /// Lädt das Bild zur übergebenen ISBN aus dem Bildverzeichnis, sonst das Standardbild
        /// </summary>
        /// <param name="isbn"></param>
        /// <returns></returns>
        public BitmapImage GetImageLernmittelFromTmp(string isbn)
        {
            try
            {
                // Plain concatenation: with folderPicturesLM "D:\Bilder\" and isbn "123" the path
                // is "D:\Bilder\123.jpg", but without the trailing separator it is
                // "D:\Bilder123.jpg". The isbn is not passed through ClearISBN.
                var _pathTmp = _configurationDatabase.folderPicturesLM + isbn + ".jpg";
                if (File.Exists(_pathTmp))
                {
                    // A failed load yields null, which is replaced by the placeholder; unlike
                    // GetImageLernmittel, exceptions here go to the user through _imr.
                    return LoadPictureFromFile(_pathTmp) ?? LoadDefaultLMPicture();
                }
                else { return LoadDefaultLMPicture(); }
            }
            catch (Exception ex) { _imr.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Fehler)); } return LoadDefaultLMPicture();
        }

        /// <summary>
        /// Reads the photo from the ModelDBSchild database, not from folderPicturesPerson. There is
        /// no try/catch, so exceptions from the database or from a null schueler reach the caller.
        /// </summary>
        public BitmapImage GetImageSchuler(Person schueler)
        {
            using (ModelDBSchild DbContext = new ModelDBSchild())
            {
                // Schueler_ID is compared as text with Person.Id. The first match wins, and no
                // match selects the gender-based placeholder.
                SISchuelerFotos sIsch = DbContext.DbSchuelerFoto.FirstOrDefault(x => x.Schueler_ID.ToString() == schueler.Id);
                if (sIsch != null)
                {
                    // The stored Foto bytes are converted directly; a conversion failure
                    // propagates to the caller.
                    return InventoryBibliothek.helpers.ConvertByteArrayToBitmapImage(sIsch.Foto);
                }
                else
                {
                    // Uses the large placeholder images; the small ones from
                    // LoadDefaultSchuelerPicture are not used here.
                    return LoadDefaultSchuelerPictureLarge(schueler);
                }


            }
        }
        /// <summary>
        /// Returns folderPicturesPerson + Id + ".jpg" for teachers, students and guests alike, so
        /// Id "42" gives a file named 42.jpg; whether the file exists is not checked.
        /// </summary>
        public string GetPathImagePerson(Person person)
        {
            // The null-conditional yields a null PersonArt for a null person, which matches no
            // case, so a null person and any other art both end in the empty string.
            switch (person?.personArt)
            {
                case PersonArt.Lehrer:
                    return _configurationDatabase.folderPicturesPerson + person.Id + ".jpg";
                case PersonArt.Schueler:
                    return _configurationDatabase.folderPicturesPerson + person.Id + ".jpg";
                case PersonArt.Gast:
                    return _configurationDatabase.folderPicturesPerson + person.Id + ".jpg";
            }
            return "";
        }

        /// <summary>
        /// Speichert das übergebene Bild im Verzeichnis der Lernmittelbilder.
        /// </summary>
        /// <param name="img"></param>
        public bool SaveImageLernmittel(BitmapImage img, string filename)
        {
            // Failures such as a missing folder or a locked file are reported to the user and
            // return false.
            try
            {
                // A null image writes nothing and still returns true.
                if (img != null)
                {
                    // FileMode.Create overwrites an existing picture of the same name. The folder
                    // must end with a separator because the path is concatenated.
                    using (var fs = new FileStream(_configurationDatabase.folderPicturesLM + filename + ".jpg", FileMode.Create))
                    {
                        // The frame is built from the decoded image, so the file is a fresh JPEG
                        // encoding at the encoder's default quality level, not a byte copy of the
                        // source.
                        var encoder = new JpegBitmapEncoder { Frames = { BitmapFrame.Create(img) } };
                        encoder.Save(fs);
                    }
                }
            }
            catch (Exception ex) { _imr.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Fehler)); return false; }
            return true;
         }

        /// <summary>
        /// Speichert das übergebene Bild in der DB
        /// </summary>
        /// <param name="img"></param>
        public bool SaveImageLernmittelToDB(BitmapImage img, string filename, string beschreibung)
        {
            // Always adds a new row. Existing rows with the same filename are not removed, unlike
            // in SaveImageLernmittelToDBsingleton, so LoadPictureFromDB may then read any one of
            // them through FirstOrDefault.
            est_Picture mypicture = new est_Picture();
            mypicture.beschreibung = beschreibung;
            mypicture.fileending = "jpg";
            mypicture.filename = filename;
            // The stored bytes are whatever BitmapImage2Array produces, while fileending is fixed
            // to "jpg".
            mypicture.picture = helpers.BitmapImage2Array(img);
            // Arrays of exactly 69714 bytes are not stored and return false; LoadPictureFromDB
            // deletes stored rows of that length when byte 39 is 14.
            if (mypicture.picture.Length != 69714)
            {
                using (ModelDBInventory DbContext = new ModelDBInventory())
                {
                    DbContext.BU_Picture.Add(mypicture);
                    DbContext.SaveChanges();
                }
                // There is no exception handling here; database errors reach the caller, which in
                // GetImageLernmittel only logs them.
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Stores the raw bytes of a file as the picture for its name and replaces earlier rows.
        /// The name is derived as in CopyImageLernmittel, so "C:\x\978.jpg" becomes "978". File and
        /// database errors are not caught.
        /// </summary>
        public bool SaveImageLernmittelToDBsingleton(string myFile)
        {
            string[] myfile = myFile.Split('\\');
            string myInvItemDescription = myfile[myfile.Length - 1];
            myInvItemDescription = myInvItemDescription.Replace(".jpg", "");
            // The file bytes are stored unchanged, so unlike in SaveImageLernmittelToDB the row
            // keeps the original encoding.
            var picdata = File.ReadAllBytes(myFile);
            est_Picture mypicture = new est_Picture();
            mypicture.beschreibung = "LM";
            mypicture.fileending = "jpg";
            mypicture.filename = myInvItemDescription;
            mypicture.picture = picdata;
            // Same 69714-byte rule as in SaveImageLernmittelToDB: such files are skipped, and
            // false is returned.
            if (mypicture.picture.Length != 69714)
            {
                using (ModelDBInventory DbContext = new ModelDBInventory())
                {
                    // Rows with this filename are removed regardless of beschreibung, and the
                    // removal and the insert go out in a single SaveChanges call.
                    var myoldlist = DbContext.BU_Picture.Where(s => s.filename == myInvItemDescription).ToArray(); ;
                    DbContext.BU_Picture.RemoveRange(myoldlist);
                    DbContext.BU_Picture.Add(mypicture);
                    DbContext.SaveChanges();
                }
                return true;
            }
            else return false;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Returns the first BU_Picture row with filename equal to isbn and beschreibung "LM" as an
        /// image, or null when there is none.
        /// </summary>
        private BitmapImage LoadPictureFromDB(string isbn)
        {
            est_Picture gss = null;
            using (ModelDBInventory DbContext = new ModelDBInventory())
            {
                gss = DbContext.BU_Picture.Where(u => u.filename == isbn && u.beschreibung == "LM").FirstOrDefault();
                if (gss == null) return null;
                // wenn Zufallsbild dann löschen
                if ((gss.picture.Length == 69714) && (gss.picture[39] == 14))
                {
                    // A row that matches both the 69714-byte length and the value 14 at index 39
                    // is deleted at once and reported as missing, so GetImageLernmittel falls back
                    // to the file.
                    DbContext.BU_Picture.Remove(gss);
                    DbContext.SaveChanges();
                    return null;
                }

            }

            // The conversion runs after the context is disposed; it only needs the byte array
            // already loaded into gss.
            return helpers.ConvertByteArrayToBitmapImage(gss.picture);
        }
        /// <summary>
        /// Lädt ein Bild aus der übergebenen Datei
        /// </summary>
        /// <param name="myFile"></param>
        /// <returns></returns>
        private BitmapImage LoadPictureFromFile(string myFile)
        {
            try
            {
                if (!string.IsNullOrEmpty(myFile))
                {
                    // RelativeOrAbsolute lets a relative path through instead of throwing in the
                    // Uri constructor.
                    Uri uriSource = new Uri(myFile, UriKind.RelativeOrAbsolute);
                    // Create source.
                    BitmapImage bitmap = new BitmapImage();
                    // BitmapImage.UriSource must be in a BeginInit/EndInit block.
                    bitmap.BeginInit();
                    // OnLoad decodes the whole image during EndInit and releases the file, so the
                    // file can be overwritten or deleted afterwards; it also makes load errors
                    // surface inside this try.
                    bitmap.CacheOption = BitmapCacheOption.OnLoad;
                    bitmap.UriSource = uriSource;
                    bitmap.EndInit();
                    return bitmap;
                }
            }
            catch (Exception ex) { log.Error(ex); return null; };

            // A null or empty path returns the delete_small icon. A load exception returns null,
            // so CopyImageLernmittel reports failure instead of saving an icon.
            return LoadDefaultPicture();
        }

        /// <summary>
        /// Fallback for an empty path: the small delete icon, not a Lernmittel placeholder.
        /// </summary>
        private BitmapImage LoadDefaultPicture()
        {
            return helpers.Bitmap2BitmapImage(Resource1.delete_small);
        }
        /// <summary>
        /// The bundled Lernm3 resource serves as the placeholder whenever a Lernmittel picture
        /// cannot be found or loaded; each call creates a new instance.
        /// </summary>
        private BitmapImage LoadDefaultLMPicture()
        {
            return helpers.Bitmap2BitmapImage(Resource1.Lernm3);
        }

        /// <summary>
        /// Teacher placeholder, loaded from the application's Images folder through a pack URI.
        /// </summary>
        private BitmapImage LoadDefaultLehrerPicture()
        {
            Uri uri = new Uri("pack://application:,,,/Images/PersonLehrer.png");
            return new BitmapImage(uri);
        }

        private BitmapImage LoadDefaultSchuelerPicture(Person schueler)
        {
            Uri uri;
            // Only the lower-cased text "männlich" picks the male image. Any other value,
            // including an empty one, picks the female image, and a null Geschlecht throws.
            if (schueler.Geschlecht.ToLower() == "männlich")
                uri = new Uri("pack://application:,,,/Images/PersonM.png");
            else
                uri = new Uri("pack://application:,,,/Images/PersonW.png");
            return new BitmapImage(uri);
        }

        private BitmapImage LoadDefaultSchuelerPictureLarge(Person schueler)
        {
            Uri uri;
            // Same gender rule as LoadDefaultSchuelerPicture, with the larger image files.
            if (schueler.Geschlecht.ToLower() == "männlich")
                uri = new Uri("pack://application:,,,/Images/PersonMLarge.PNG");
            else
                uri = new Uri("pack://application:,,,/Images/PersonWLarge.PNG");
            return new BitmapImage(uri);
        }



        /// <summary>
        /// Picks the icon of a mobile transfer step: 1 gives mobilExport.png, 2 gives
        /// mobilImport.jpg, and any other number gives the V-icon.
        /// </summary>
        public BitmapImage LoadBU_MOBILVorgangPicture(int nummer)
        {
            Uri uri;
            if (nummer == 1)
                uri = new Uri("pack://application:,,,/Images/mobilExport.png");
            else if (nummer == 2)
                uri = new Uri("pack://application:,,,/Images/mobilImport.jpg");
            else
                uri = new Uri("pack://application:,,,/Images/V-icon.png");
            return new BitmapImage(uri);
        }

        /// <summary>
        /// Kopiert alle Lernmittel Pictures aus der Datenbank in ein Directory
        /// </summary>
        /// <param name="pathDestination"></param>
        /// <returns></returns>
        public bool CopyBU_MOBILAllLMPictures(string pathDestination)
        {
            // The first failing write stops the loop and returns false, and the files written
            // before it remain in the destination.
            try
            {
                using (ModelDBInventory DbContext = new ModelDBInventory())
                {
                    // ToList loads every "LM" row with its picture bytes into memory before the
                    // first file is written.
                    DbContext.BU_Picture.Where(u => u.beschreibung == "LM").ToList().ForEach(s =>
                    {
                        // pathDestination is concatenated directly, so it needs a trailing
                        // separator: "E:\Export\" with filename "978" and fileending "jpg" gives
                        // E:\Export\978.jpg. WriteAllBytes overwrites existing files.
                        File.WriteAllBytes(pathDestination + s.filename + "." + s.fileending, s.picture);
                    });
                }
            }
            catch (Exception ex) { log.Error(ex); return false; }

            return true;
        }

        /// <summary>
        /// The aktiv argument is ignored; every call returns a new V-icon image.
        /// </summary>
        public BitmapImage GetImageAktiv(bool aktiv)
        {
            Uri uri = new Uri("pack://application:,,,/Images/V-icon.png");
            return new BitmapImage(uri);
        }
        #endregion
    }
}
