/*
 * Supplies the pictures and icons that the inventory UI shows. A learning-material picture is
 * looked up in three places: first the BU_Picture table, then a .jpg in the configured picture
 * folder, and last a built-in default. A picture that is found only on disk is written into the
 * table on the way, so the next lookup finds it there. Person pictures come from the person folder
 * or from a pack-URI default chosen by gender and leaving date. GetDrucklistenIcons builds a
 * fixed, sorted catalogue of print templates, and small status icons are cached in fields once
 * they have been converted. Failures are logged, shown through the info-message repository, or
 * left to propagate, depending on the method.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media.Imaging;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;

using log4net;
using System.Reflection;
using Business;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Implements IPictureProvider against the Entity Framework context ModelDBInventory. Each
    /// database operation opens its own short-lived context in a using block, so no tracked
    /// entities outlive a call.
    /// </summary>
    public class PictureProviderEF : IPictureProvider
    {
        /// <summary>
        /// The logger is named after the declaring type, found by reflection. It records failures
        /// that are kept from the user, while _imr is used for messages the user should see.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Byte length that marks a picture as unwanted. SaveImageLernmittelToDB and
        /// SaveImageLernmittelToDBsingleton refuse to store data of exactly this length.
        /// LoadPictureFromDB deletes a stored row of this length when an extra byte test also
        /// matches.
        /// </summary>
        private const int SizeWrongPictureImage = 69714;

        private DateTime localDBMinVal = new DateTime(1900, 1, 1);
        /// <summary>
        /// This field and the other *Small fields are filled lazily by GetErrorIcons. Each stays
        /// null until its icon is first requested, and the same instance is returned from then on.
        /// </summary>
        private BitmapImage deleteSmall;
        /// <summary>
        /// Provides folderPicturesLM and folderPicturesPerson. Several methods join these folders
        /// by plain string concatenation, so they only form valid paths when the configured folder
        /// value ends with a directory separator.
        /// </summary>
        private readonly ConfigurationDatabase _configurationDatabase;
        /// <summary>
        /// Receives messages meant for the user, each paired with an enumErrorIcons value that
        /// picks its icon.
        /// </summary>
        private IInfoMsgRepository _imr;
        private BitmapImage removeSmall;
        private BitmapImage inputSmall;
        private BitmapImage outputSmall;
        private BitmapImage acceptSmall;

        /// <summary>
        /// Declares the gdi32 DeleteObject entry point, which frees a GDI handle such as the one
        /// returned by Bitmap.GetHbitmap and returns false if the handle was not valid.
        /// </summary>
        [DllImport("gdi32.dll", EntryPoint = "DeleteObject")]
        public static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// Both dependencies are stored as given. Every folder path and every user message in the
        /// class depends on them.
        /// </summary>
        public PictureProviderEF(ConfigurationDatabase cd, IInfoMsgRepository imr)
        {
            _imr = imr;
            _configurationDatabase = cd;
        }

        /// <summary>
        /// Copies a picture file into the learning-material folder under its own base name. For
        /// example, C:\scan\978123.jpg is loaded, reduced to "978123" and saved as folderPicturesLM
        /// + "978123.jpg" by SaveImageLernmittel. The method returns false if loading yields null,
        /// if saving fails or if an exception is caught. It returns true when the save succeeds,
        /// and also when the derived name is empty, in which case nothing is written.
        /// </summary>
        public bool CopyImageLernmittel(string filePathname)
        {
            try
            {
                // A load error gives null here. An empty path gives the delete icon instead, whose
                // derived name is empty, so the method ends with true without saving.
                BitmapImage image = LoadPictureFromFile(filePathname);
                if (image != null)
                {
                    // Only backslashes split the path. A path using forward slashes keeps its
                    // folders in the derived name.
                    string[] intArray = filePathname.Split('\\');
                    string isb = intArray[intArray.Length - 1];
                    // Replace removes every occurrence of ".jpg" and is case-sensitive, so a file
                    // ending in ".JPG" keeps its extension in the name.
                    isb = isb.Replace(".jpg", "");
                    if (isb != string.Empty)
                        return SaveImageLernmittel(image, isb);
                }
                else
                    return false;
            }
            catch (Exception e)
            {
                // Any exception from loading, splitting or saving is shown to the user with the
                // Error icon and reported as failure.
                _imr.SetInfoMessage(new InfoMsg(e.Message, enumErrorIcons.Error));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Removes a learning-material picture from both stores: the .jpg in the picture folder,
        /// then every BU_Picture row whose filename equals lernmittelId, whatever its beschreibung.
        /// The file is deleted first. If File.Delete throws, for example because the file is in
        /// use, control jumps to the catch and the database rows are left in place.
        /// </summary>
        public void DeleteImageLernmittel(string lernmittelId)
        {
            try
            {
                File.Delete(Path.Combine(_configurationDatabase.folderPicturesLM, lernmittelId + ".jpg"));

                using (ModelDBInventory modelDb = new ModelDBInventory())
                {

                    // ToList materialises the matches before the loop, so removing rows from the
                    // set does not disturb the enumeration.
                    List<est_Picture> myPicture = modelDb.BU_Picture.Where((s) => s.filename == lernmittelId).ToList();
                    if (myPicture.Count > 0)
                    {
                        foreach (est_Picture p in myPicture)
                        {
                            modelDb.BU_Picture.Remove(p);
                            // SaveChanges runs once per removed row, so each deletion commits on
                            // its own. An exception part way through leaves the earlier removals
                            // committed.
                            modelDb.SaveChanges();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                _imr.SetInfoMessage(new InfoMsg(e.Message, enumErrorIcons.Error));
            }
        }

        /// <summary>
        /// Builds the catalogue of print templates offered to the user. Each entry takes a numeric
        /// id from its constructor, a preview image from Resource1, a display description, a path
        /// relative to the Listen folder, the bare file name, a tooltip and a category. Some
        /// entries also set BedarfNav. Several entries share one template file and differ only in
        /// id, texts and picture. The result is a list that holds exactly one inner list, so
        /// callers index element 0.
        /// </summary>
        public List<List<DrucklistenVorschau>> GetDrucklistenIcons()
        {
            List<List<DrucklistenVorschau>> myPackage = new List<List<DrucklistenVorschau>>();
            List<DrucklistenVorschau> drucklistenVorschaus = new List<DrucklistenVorschau>();

            DrucklistenVorschau d0 = new DrucklistenVorschau(1);
            // Bitmap2BitmapImage converts a System.Drawing bitmap resource into a WPF BitmapImage.
            // Each call makes a new image, so every call to this method builds fresh pictures.
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Befehlstableau Ausgabe";
            d0.RelativPath = @"Listen\Befehlstableau Lehrmittelausgabe.lst";
            d0.FileName = "Befehlstableau Lehrmittelausgabe.lst";
            d0.DescriptionTooltip = "Befehlsliste Inventory Vorlage";
            d0.Kategorie = enumDrucklisteKategorie.Einstellung;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(2);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl2);
            d0.Description = "Befehlstableau Rückgabe";
            d0.RelativPath = @"Listen\Befehlstableau Lehrmittelrückgabe.lst";
            d0.FileName = "Befehlstableau Lehrmittelrückgabe.lst";
            d0.DescriptionTooltip = "Befehlsliste Inventory Vorlage";
            d0.Kategorie = enumDrucklisteKategorie.Einstellung;
            drucklistenVorschaus.Add(d0);


            d0 = new DrucklistenVorschau(3);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl3);
            d0.Description = "Scanner-Codierungstest";
            d0.FileName = "Scanner Codierung.lst";
            d0.RelativPath = @"Listen\Scanner Codierung.lst";
            d0.DescriptionTooltip = "Scanner Codierungs Vorlage";
            d0.Kategorie = enumDrucklisteKategorie.Einstellung;
            drucklistenVorschaus.Add(d0);


            d0 = new DrucklistenVorschau(4);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl4);
            d0.Description = "Lernmittel Übersicht (Auswahl)";
            d0.RelativPath = @"Listen\Lernmittel.lst";
            d0.FileName = "Lernmittel.lst";
            d0.DescriptionTooltip = "Alle Lernmittel des Schülers";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(5);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl5);
            d0.Description = "Schüler mit seinen Lernmitteln";
            d0.RelativPath = @"Listen\alleLernmitteldesSchuelers.lst";
            d0.FileName = "alleLernmitteldesSchuelers.lst";
            d0.DescriptionTooltip = "Alle Lernmittel des Schülers";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(6);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl6);
            d0.Description = "Lernmittel der Personen";
            d0.RelativPath = @"Listen\alleLernmitteldesSchuelers2.lst";
            d0.FileName = "alleLernmitteldesSchuelers2.lst";
            d0.DescriptionTooltip = "Alle Lernmittel des Schülers";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            // Only some entries set BedarfNav. The others keep whatever value DrucklistenVorschau
            // gives it by default.
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(7);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl7);
            d0.Description = "Die in der Klasse vergebenen Lernmittel";
            d0.RelativPath = @"Listen\alleLernmittelderKlasse.lst";
            d0.FileName = "alleLernmittelderKlasse.lst";
            d0.Kategorie = enumDrucklisteKategorie.Klasse;
            d0.DescriptionTooltip = "Alle Lernmittel die an Personen der Klasse verliehen sind";
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(8);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl8);
            d0.Description = "Etiketten des Lernmittels (alle)";
            // Entries 8, 22 and 25 all point at LabelLernmittel.lbl. Only their id, description,
            // tooltip and picture tell them apart.
            d0.RelativPath = @"Listen\LabelLernmittel.lbl";
            d0.FileName = "LabelLernmittel.lbl";
            d0.DescriptionTooltip = "Alle Exemplare mit Etikettendruck = J/N";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(22);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl22);
            d0.Description = "Etiketten ungedruckt(neu hinzugefügte)";
            d0.RelativPath = @"Listen\LabelLernmittel.lbl";
            d0.FileName = "LabelLernmittel.lbl";
            d0.DescriptionTooltip = "Nur die bislang noch nicht gedruckten Etiketten";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(25);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl8);
            d0.Description = "Etiketten für Exemplare";
            d0.RelativPath = @"Listen\LabelLernmittel.lbl";
            d0.FileName = "LabelLernmittel.lbl";
            d0.DescriptionTooltip = "Alle Exemplare mit Etikettendruck = N";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);


            d0 = new DrucklistenVorschau(9);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl9);
            d0.Description = "Lehrer mit Lernmitteln";
            d0.RelativPath = @"Listen\alleLernmitteldesLehrers.lst";
            d0.FileName = "alleLernmitteldesLehrers.lst";
            d0.DescriptionTooltip = "Übersicht für die Lernmittel des Lehrers";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(10);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl10);
            d0.Description = "Statistik Lernmittel";
            d0.RelativPath = @"Listen\alleLernmittelStatistik.lst";
            d0.FileName = "alleLernmittelStatistik.lst";
            d0.DescriptionTooltip = "Statistik für Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(11);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl11);
            d0.Description = "Logbuch Lernmittel";
            d0.RelativPath = @"Listen\LogBuchLM.lst";
            d0.FileName = "LogBuchLM.lst";
            d0.DescriptionTooltip = "Übersicht für das Logbuch eines Lernmittels";
            d0.Kategorie = enumDrucklisteKategorie.Bestellung;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(12);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl12);
            d0.Description = "Klasse mit Schülern";
            d0.RelativPath = @"Listen\Schueler.lst";
            d0.FileName = "Schueler.lst";
            d0.DescriptionTooltip = "Klasse mit Schülern";
            d0.Kategorie = enumDrucklisteKategorie.Klasse;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);


            d0 = new DrucklistenVorschau(14);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl14);
            d0.Description = "Pakete";
            d0.RelativPath = @"Listen\Pakete.lst";
            d0.FileName = "Pakete.lst";
            d0.DescriptionTooltip = "Übersicht für Pakete";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(18);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl18);
            d0.Description = "Kaufliste";
            d0.RelativPath = @"Listen\KauflisteSchueler.lst";
            d0.FileName = "KauflisteSchueler.lst";
            d0.DescriptionTooltip = "Die gekauften Lernmittel der Schüler";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(19);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl19);
            d0.Description = "Leihliste";
            d0.RelativPath = @"Listen\LeihlisteSchueler.lst";
            d0.FileName = "LeihlisteSchueler.lst";
            d0.DescriptionTooltip = "Die geliehenen Lernmittel der Schüler";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(20);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl20);
            d0.Description = "Gutscheinliste";
            d0.RelativPath = @"Listen\GutscheinlisteSchueler.lst";
            d0.FileName = "GutscheinlisteSchueler.lst";
            d0.DescriptionTooltip = "Gutscheinliste für Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(16);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl16);
            d0.Description = "Klasse mit Schülern mit Lernmitteln";
            d0.RelativPath = @"Listen\alleLernmitteldesSchuelers3.lst";
            d0.FileName = "alleLernmitteldesSchuelers3.lst";
            d0.DescriptionTooltip = "Alle Schüler der Klasse mit ihren Lernmitteln";
            d0.Kategorie = enumDrucklisteKategorie.Klasse;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(21);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl21);
            d0.Description = "Klasse mit Schülern mit Lernmittel Einzelblatt";
            d0.RelativPath = @"Listen\alleLernmitteldesSchuelersUndPaket.lst";
            d0.FileName = "alleLernmitteldesSchuelersUndPaket.lst";
            d0.DescriptionTooltip = "Alle Schüler der Klasse mit Paket";
            d0.Kategorie = enumDrucklisteKategorie.Klasse;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);


            d0 = new DrucklistenVorschau(23);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl23);
            d0.Description = "Inventur markiert";
            // Entries 23 and 24 reuse Lernmittel.lst, the same template as entry 4, under other
            // ids and descriptions.
            d0.RelativPath = @"Listen\Lernmittel.lst";
            d0.FileName = "Lernmittel.lst";
            d0.DescriptionTooltip = "Übersicht für Lernmittel die bei der Inventur gezählt sind";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(24);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl23);
            d0.Description = "Inventur nicht markiert";
            d0.RelativPath = @"Listen\Lernmittel.lst";
            d0.FileName = "Lernmittel.lst";
            d0.DescriptionTooltip = "Übersicht für Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(15);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl15);
            d0.Description = "Lernmittel mit allen Leihnehmern";
            d0.RelativPath = @"Listen\AusgegebenesLManSchuelerKlasse.lst";
            d0.FileName = "AusgegebenesLManSchuelerKlasse.lst";
            d0.DescriptionTooltip = "Übersicht für Lernmittel innerhalb einer Klasse";
            d0.Kategorie = enumDrucklisteKategorie.Klasse;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(26);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl24);
            d0.Description = "Ausweis außen";
            d0.RelativPath = @"Listen\SchuelerAusweisAusen.lbl";
            d0.FileName = "SchuelerAusweisAusen.lbl";
            d0.DescriptionTooltip = "Vorlage für Schülerausweise";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(27);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl25);
            d0.Description = "Ausweis innen";
            d0.RelativPath = @"Listen\SchuelerAusweisInnen.lbl";
            d0.FileName = "SchuelerAusweisInnen.lbl";
            d0.DescriptionTooltip = "Schüler Ausweis Innenseite";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            drucklistenVorschaus.Add(d0);
            d0 = new DrucklistenVorschau(28);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl26);
            d0.Description = "Ausweis Id vorne";
            d0.RelativPath = @"Listen\SchuelerAusweisIdVorne.lbl";
            d0.FileName = "SchuelerAusweisIdVorne.lbl";
            d0.DescriptionTooltip = "Schülerausweis Id";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(29);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl27);
            d0.Description = "Gäste/Praktikantenliste";
            d0.RelativPath = @"Listen\Praktikanten.lst";
            d0.FileName = "Praktikanten.lst";
            d0.DescriptionTooltip = "Liste aller Gäste";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(29);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl29);
            d0.Description = "Mahnung";
            d0.RelativPath = @"Listen\MahnungSchueler.lst";
            d0.FileName = "MahnungSchueler.lst";
            d0.DescriptionTooltip = "Mahnung für Schüler mit nicht zurückgegebenen Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.True;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(30);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl28);
            d0.Description = "Verkaufte Lernmittel";
            d0.RelativPath = @"Listen\alleLernmittelVerkauft.lst";
            d0.FileName = "alleLernmittelVerkauft.lst";
            d0.DescriptionTooltip = "Liste aller verkauften Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(31);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl28);
            d0.Description = "Verschwundene Lernmittel";
            d0.FileName = "alleLernmittelVerschwunden.lst";
            d0.RelativPath = @"Listen\alleLernmittelVerschwunden.lst";
            d0.DescriptionTooltip = "Liste aller verschwundenen Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(32);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl32);
            d0.Description = "Haftschein";
            d0.RelativPath = @"Listen\Haftschein.lst";
            d0.FileName = "Haftschein.lst";
            d0.DescriptionTooltip = "Haftschein Schüler für Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(34);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl28);
            d0.Description = "Ausgemusterte Lernmittel";
            d0.FileName = "alleLernmittelAusgemustert.lst";
            d0.RelativPath = @"Listen\alleLernmittelAusgemustert.lst";
            d0.DescriptionTooltip = "Liste aller ausgemusterten Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(35);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl32);
            d0.Description = "Rechnung";
            d0.RelativPath = @"Listen\RechnungPerson.lst";
            d0.FileName = "RechnungPerson.lst";
            d0.DescriptionTooltip = "Rechnungsvorlage für Personen";
            d0.Kategorie = enumDrucklisteKategorie.Rechnung;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(36);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl9);
            d0.Description = "Lehrer mit Lernmitteln alternativ";
            d0.RelativPath = @"Listen\alleLernmitteldesLehrers2.lst";
            d0.FileName = "alleLernmitteldesLehrers2.lst";
            d0.DescriptionTooltip = "Lernmittel die an den Lehrer ausgegeben wurden";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(37);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl6);
            d0.Description = "Lernmittel des Schülers";
            d0.RelativPath = @"Listen\alleLernmitteldesSchuelers.lst";
            d0.FileName = "alleLernmitteldesSchuelers.lst";
            d0.DescriptionTooltip = "Lernmittel die an den Schüler ausgegeben wurden";
            d0.Kategorie = enumDrucklisteKategorie.Klasse;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(38);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl6);
            d0.Description = "Lernmittel die an Schüler ausgegeben wurden";
            d0.RelativPath = @"Listen\AusgegebenesLManSchueler.lst";
            d0.FileName = "AusgegebenesLManSchueler.lst";
            d0.DescriptionTooltip = "Lernmittel die an die Schüler ausgegeben wurden";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(39);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl6);
            d0.Description = "Bücher";
            d0.RelativPath = @"Listen\Buecher.lst";
            d0.FileName = "Buecher.lst";
            d0.DescriptionTooltip = "Erstellt eine Übersicht für die vorhandenen Lernmittel";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(40);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl6);
            d0.Description = "Rechnung Betrieb";
            d0.RelativPath = @"Listen\RechnungBetriebVerkauf.lst";
            d0.FileName = "RechnungBetriebVerkauf.lst";
            d0.DescriptionTooltip = "Rechnung für den Betrieb mit dessen Anschrift";
            d0.Kategorie = enumDrucklisteKategorie.Rechnung;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(41);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl6);
            d0.Description = "Gruppen";
            d0.RelativPath = @"Listen\Gruppen.lst";
            d0.FileName = "Gruppen.lst";
            d0.DescriptionTooltip = "Erstellt eine Übersicht für die vorhandenen Gruppen";
            d0.Kategorie = enumDrucklisteKategorie.Pakete;
            d0.BedarfNav = enumDrucklisteBedarfNav.False;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(43);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "RNG Person verkauf";
            d0.RelativPath = @"Listen\RechnungPersonVerkauf.lst";
            d0.FileName = "RechnungPersonVerkauf.lst";
            d0.DescriptionTooltip = "Die Rechnung beinhaltet alle an den Schüler verkauten Lernmittel.";
            d0.Kategorie = enumDrucklisteKategorie.Rechnung;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(45);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Leihgabe Person";
            d0.RelativPath = @"Listen\LeihePerson.lst";
            d0.FileName = "LeihePerson.lst";
            d0.DescriptionTooltip = "Alle Lernmittel der Person";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.True;

            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(44);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Verpflichtungserklärung";
            d0.RelativPath = @"Listen\Verpflichtungserklärung.lst";
            d0.FileName = "Verpflichtungserklärung.lst";
            d0.DescriptionTooltip = "Erstellt eine Verpflichtungserklärung für die jeweilige Person";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(46);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Log Person";
            d0.RelativPath = @"Listen\LogBuchungenPerson.lst";
            d0.FileName = "LogBuchungenPerson.lst";
            d0.DescriptionTooltip = "Erstellt eine Übersicht für die Logbücher der jeweiligen Person";
            d0.Kategorie = enumDrucklisteKategorie.Bestellung;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(47);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Logbuch";
            d0.RelativPath = @"Listen\LogBuch.lst";
            d0.FileName = "LogBuch.lst";
            d0.DescriptionTooltip = "Erstellt eine Übersicht für die Logbücher";
            d0.Kategorie = enumDrucklisteKategorie.Bestellung;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(48);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Räume";
            d0.RelativPath = @"Listen\Raum.lst";
            d0.FileName = "Raum.lst";
            d0.DescriptionTooltip = "Erstellt eine Übersicht für die Räume";
            d0.Kategorie = enumDrucklisteKategorie.Raum;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(49);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl1);
            d0.Description = "Mahnung verkaufte Lernmittel";
            d0.RelativPath = @"Listen\MahnungPersonVerkauf.lst";
            d0.FileName = "MahnungPersonVerkauf.lst";
            d0.DescriptionTooltip = "Listet die an eine Person verkauften Lernmittel auf";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.True;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(50);
            // The resources for entries 50, 51 and 52 are read through
            // ConvertByteArrayToBitmapImage instead of Bitmap2BitmapImage.
            d0.Picture = helpers.ConvertByteArrayToBitmapImage(Resource1.Dl50);
            d0.Description = "IPad Rückgabe";
            d0.RelativPath = @"Listen\IPadrueckgabe.lst";
            d0.FileName = "IPadrueckgabe.lst";
            d0.DescriptionTooltip = "Rückgabeformular für elektronische Geräte welche der Schüler unterzeichnet";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.True;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(51);
            d0.Picture = helpers.ConvertByteArrayToBitmapImage(Resource1.dl51);
            d0.Description = "Schülerliste QR-Code";
            d0.RelativPath = @"Listen\SchuelerQR.lst";
            d0.FileName = "SchuelerQR.lst";
            d0.DescriptionTooltip = "Liste für Schüler mit QR-Code(2-D) für Handyscan";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.True;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(53);
            d0.Picture = helpers.Bitmap2BitmapImage(Resource1.dl29);
            d0.Description = "Mahnung verkaufte Lernmittel Stufe2";
            d0.RelativPath = @"Listen\MahnungSchuelerStufe2.lst";
            d0.FileName = "MahnungSchuelerStufe2.lst";
            d0.DescriptionTooltip = "Mahnstufe 2 für die Person";
            d0.Kategorie = enumDrucklisteKategorie.Ausgabe;
            d0.BedarfNav = enumDrucklisteBedarfNav.True;
            drucklistenVorschaus.Add(d0);

            d0 = new DrucklistenVorschau(52);
            d0.Picture = helpers.ConvertByteArrayToBitmapImage(Resource1.dl51);
            d0.Description = "Liste Exemplare";
            d0.RelativPath = @"Listen\Exemplare.lst";
            d0.FileName = "Exemplare.lst";
            d0.DescriptionTooltip = "Liste für Exemplare(klein)";
            d0.Kategorie = enumDrucklisteKategorie.Lernmittel;
            // PersonKlasseSep is set only on this entry. Every other explicit BedarfNav value in
            // the catalogue is True or False.
            d0.BedarfNav = enumDrucklisteBedarfNav.PersonKlasseSep;
            drucklistenVorschaus.Add(d0);

            // The entries are sorted by the underlying value of Kategorie, then by Description, so
            // the order of the Add calls above does not decide the displayed order. OrderBy is
            // stable, so entries with the same category and description keep their insertion
            // order.
            myPackage.Add(drucklistenVorschaus.OrderBy(s => s.Kategorie).ThenBy(s => s.Description).ToList());
            return myPackage;
        }

        /// <summary>
        /// Returns the small icon for a message kind, converting each resource only on first use
        /// and caching it in its field. Done and Add share acceptSmall: whichever is requested
        /// first creates it, and both then return the same instance. Any other enum value returns
        /// null.
        /// </summary>
        public BitmapImage GetErrorIcons(enumErrorIcons ErrorIcons)
        {
            switch (ErrorIcons)
            {
                case enumErrorIcons.Error:
                    if (deleteSmall == null)
                    {
                        deleteSmall = helpers.Bitmap2BitmapImage(Resource1.delete_small);
                    }
                    return deleteSmall;
                case enumErrorIcons.Remove:
                    if (removeSmall == null)
                    {
                        removeSmall = helpers.Bitmap2BitmapImage(Resource1.remove_small);
                    }
                    return removeSmall;
                case enumErrorIcons.Done:
                    if (acceptSmall == null)
                        acceptSmall = helpers.Bitmap2BitmapImage(Resource1.accept_small);
                    return acceptSmall;
                case enumErrorIcons.Input:
                    if (inputSmall == null)
                    {
                        inputSmall = helpers.Bitmap2BitmapImage(Resource1.Input);
                    }
                    return inputSmall;
                case enumErrorIcons.Output:
                    if (outputSmall == null)
                    {
                        outputSmall = helpers.Bitmap2BitmapImage(Resource1.Output);
                    }
                    return outputSmall;
                case enumErrorIcons.Add:
                    if (acceptSmall == null)
                    {
                        acceptSmall = helpers.Bitmap2BitmapImage(Resource1.accept_small);
                    }
                    return acceptSmall;
                default:
                    return null;
            }
        }

        public BitmapImage GetImageLehrer(string lehrerId)
        {
            return null;
        }

        /// <summary>
        /// Resolves a learning-material picture in three steps. The first is a BU_Picture row keyed
        /// by the raw isbn with beschreibung "LM". The second is a folder file named after
        /// helpers.ClearISBN(isbn), which is then stored in the table under the raw isbn so the
        /// next call finds it in step one. The last is the Lernm3 default. A null or empty isbn
        /// gives the default directly. Any exception, such as an unreachable database, is logged
        /// and also gives the default.
        /// </summary>
        public BitmapImage GetImageLernmittel(string isbn)
        {
            try
            {
                if (!string.IsNullOrEmpty(isbn))
                {
                    BitmapImage bi = LoadPictureFromDB(isbn);
                    if (bi != null)
                        return bi;

                    // The file name is built from the cleaned ISBN, while both the database lookup
                    // and the later store use the isbn exactly as passed in.
                    string pathPicture = Path.Combine(_configurationDatabase.folderPicturesLM, helpers.ClearISBN(isbn) + ".jpg");

                    if (File.Exists(pathPicture))
                    {
                        BitmapImage l = LoadPictureFromFile(pathPicture);
                        // A file that exists but cannot be decoded gives the default image and is
                        // not written to the database.
                        if (l == null) return LoadDefaultLMPicture();
                        try
                        {
                            // A failure to store is only logged, so the caller still gets the
                            // picture. A false result, for data of the unwanted length, is ignored
                            // here as well.
                            SaveImageLernmittelToDB(l, isbn, "LM");
                        }
                        catch (Exception e)
                        {
                            log.Error(e);
                        }
                        return l;
                    }
                    return LoadDefaultLMPicture();
                }
            }
            catch (Exception e)
            {
                log.Error(e);
            }

            return LoadDefaultLMPicture();
        }
        /// <summary>
        /// Reads a picture straight from the learning-material folder by raw isbn, without
        /// ClearISBN, without the database and without storing anything. A missing or unreadable
        /// file gives the Lernm3 default. Exceptions are shown to the user instead of logged.
        /// </summary>
        public BitmapImage GetImageLernmittelFromTmp(string isbn)
        {
            try
            {
                var pathPicture = _configurationDatabase.folderPicturesLM + isbn + ".jpg";
                if (File.Exists(pathPicture))
                {
                    return (LoadPictureFromFile(pathPicture) ?? LoadDefaultLMPicture());
                }
                return (LoadDefaultLMPicture());
            }
            catch (Exception e)
            {
                _imr.SetInfoMessage(new InfoMsg(e.Message, enumErrorIcons.Error));
            }

            return (LoadDefaultLMPicture());
        }

        /// <summary>
        /// Looks for a file named after the person's Id in the person folder. If it is missing or
        /// unreadable, the large default chosen by gender and leaving date is returned. A null
        /// schueler throws NullReferenceException, since nothing here catches it.
        /// </summary>
        public BitmapImage GetImageSchuler(Person schueler)
        {
            string pathPicture = _configurationDatabase.folderPicturesPerson + schueler.Id + ".jpg";
            if (File.Exists(pathPicture))
            {
                return LoadPictureFromFile(pathPicture) ?? LoadDefaultSchuelerPictureLarge(schueler);
            }
            return LoadDefaultSchuelerPictureLarge(schueler);
        }

        /// <summary>
        /// Builds the expected picture path for a person. Lehrer, Schueler and Person all map to
        /// the same folderPicturesPerson + Id + ".jpg". The path is not checked for existence.
        /// </summary>
        public string GetPathImagePerson(Person person)
        {
            // With a null person, the null-conditional access gives a null personArt, so the
            // method returns an empty string. Any kind not listed below also gives an empty
            // string.
            var personart = person?.personArt;
            if (personart != null)
            {
                switch (personart)
                {
                    case PersonArt.Lehrer:
                        return _configurationDatabase.folderPicturesPerson + person.Id + ".jpg";
                    case PersonArt.Schueler:
                        return _configurationDatabase.folderPicturesPerson + person.Id + ".jpg";
                    case PersonArt.Person:
                        return _configurationDatabase.folderPicturesPerson + person.Id + ".jpg";
                    default:
                        break;
                }
            }
            return "";
        }

        /// <summary>
        /// Re-encodes img as JPEG into the learning-material folder as filename + ".jpg". The
        /// result is a new JPEG, not a byte copy of the source. FileMode.Create overwrites an
        /// existing file. A null img writes nothing but still returns true. Any I/O or encoding
        /// exception is shown to the user and gives false.
        /// </summary>
        public bool SaveImageLernmittel(BitmapImage img, string filename)
        {
            try
            {
                if (img != null)
                {
                    using (var fileStream = new FileStream(_configurationDatabase.folderPicturesLM + filename + ".jpg", FileMode.Create))
                    {
                        var encoder = new JpegBitmapEncoder();
                        encoder.Frames.Add(BitmapFrame.Create(img));
                        encoder.Save(fileStream);
                    }
                }
            }
            catch (Exception e)
            {
                _imr.SetInfoMessage(new InfoMsg(e.Message, enumErrorIcons.Error));
                return false;
            }
            return true;
        }



        /// <summary>
        /// Stores a picture in BU_Picture as JPEG bytes produced by helpers.BitmapImage2Array. Data
        /// of exactly SizeWrongPictureImage bytes is refused with false and the database is not
        /// touched. Otherwise the method returns true whether it inserted, replaced or left the row
        /// unchanged. Exceptions are not caught here and reach the caller.
        /// </summary>
        public bool SaveImageLernmittelToDB(BitmapImage img, string filename, string beschreibung)
        {
            est_Picture ep = new est_Picture();
            ep.beschreibung = beschreibung;
            ep.fileending = "jpg";
            ep.filename = filename;
            ep.picture = helpers.BitmapImage2Array(img);

            if (ep.picture.Length != SizeWrongPictureImage)  // falsches Bild nicht abspeichern
            {
                using (ModelDBInventory modelDb = new ModelDBInventory())
                {
                    // The existing row is found by filename alone, so a row with a different
                    // beschreibung also counts as present. In that case no new "LM" row is added.
                    var findIt = modelDb.BU_Picture.Where((s) => s.filename == filename).FirstOrDefault();
                    if (findIt == null)
                    {
                        modelDb.BU_Picture.Add(ep);
                        modelDb.SaveChanges();
                    }
                    else
                    {
                        // Byte length is the only change test. For example, an old picture of
                        // 10000 bytes is kept when the new one also has 10000 bytes, even if the
                        // content differs. A differing length replaces only the picture bytes,
                        // keeping the row's beschreibung, and the user is told an existing picture
                        // was overwritten.
                        if (findIt.picture.Length != ep.picture.Length)
                        {
                            findIt.picture = ep.picture;
                            modelDb.SaveChanges();
                            _imr.SetInfoMessage(new InfoMsg("Vorhandenes Bild wurde überschrieben.", enumErrorIcons.Remove));
                        }
                    }
                }
                return true;
            }
            return false;
        }



        /// <summary>
        /// Stores a file's raw bytes, without re-encoding, as the "LM" picture for the name derived
        /// from its path. The name is derived as in CopyImageLernmittel, so C:\scan\978123.jpg
        /// becomes "978123". Data of exactly SizeWrongPictureImage bytes is refused with false.
        /// File and database exceptions are not caught.
        /// </summary>
        public bool SaveImageLernmittelToDBsingleton(string myFile)
        {
            string[] intArray = myFile.Split('\\');
            string isb = intArray[intArray.Length - 1];
            isb = isb.Replace(".jpg", "");

            // ReadAllBytes throws for a missing or unreadable file before any database change is
            // made.
            byte[] data = System.IO.File.ReadAllBytes(@myFile);

            est_Picture ep = new est_Picture();
            ep.beschreibung = "LM";
            ep.fileending = "jpg";
            ep.filename = isb;
            ep.picture = data;

            if (ep.picture.Length != SizeWrongPictureImage)  // falsches Bild nicht abspeichern
            {
                using (ModelDBInventory modelDb = new ModelDBInventory())
                {
                    // Every row with this filename is removed first, whatever its beschreibung, so
                    // the insert that follows leaves a single row. The two SaveChanges calls
                    // commit separately, so if the insert fails, the old rows are already gone.
                    var findIt = modelDb.BU_Picture.Where((s) => s.filename == isb).ToArray();
                    modelDb.BU_Picture.RemoveRange(findIt);
                    modelDb.SaveChanges();
                    modelDb.BU_Picture.Add(ep);
                    modelDb.SaveChanges();
                }

                return true;
            }
            return false;
        }

        #region lade Bild aus DB

        /// <summary>
        /// Reads the "LM" row for isbn and converts its bytes to a BitmapImage. It returns null
        /// when no row exists. A row that has the unwanted length and whose byte at index 39 equals
        /// 14 is deleted and also gives null, so GetImageLernmittel falls back to the folder file
        /// and stores that file again.
        /// </summary>
        private BitmapImage LoadPictureFromDB(string isbn)
        {
            est_Picture bP = null;

            using (ModelDBInventory modelDb = new ModelDBInventory())
            {
                bP = modelDb.BU_Picture.Where(u => u.filename == isbn && u.beschreibung == "LM").FirstOrDefault();
                if (bP == null)
                {
                    return null;
                }
                else
                {
                    // The && operator checks the length first, so picture[39] is read only on data
                    // of SizeWrongPictureImage bytes, which is well inside the array.
                    if ((bP.picture.Length == SizeWrongPictureImage) && (bP.picture[39] == 14))
                    {
                        modelDb.BU_Picture.Remove(bP);
                        modelDb.SaveChanges();
                        return null;
                    }
                }
            }

            if (bP.picture == null)
                return null;

            return InventoryBibliothek.helpers.ConvertByteArrayToBitmapImage(bP.picture); ;
        }

        #endregion


        #region lade Bild aus File

        /// <summary>
        /// Decodes a picture file into a BitmapImage. The Uri accepts both absolute and relative
        /// paths. A missing or undecodable file is logged and gives null.
        /// </summary>
        private BitmapImage LoadPictureFromFile(string myFile)
        {
            try
            {

                if (!string.IsNullOrEmpty(myFile))
                {
                    var uri = new Uri(myFile, UriKind.RelativeOrAbsolute);
                    BitmapImage image = new BitmapImage();
                    image.BeginInit();
                    // With OnLoad the whole file is read during EndInit and the file is not held
                    // open afterwards. Without it, decoding would be deferred and the source file
                    // could stay locked, so it could not be overwritten or deleted.
                    image.CacheOption = BitmapCacheOption.OnLoad;
                    image.UriSource = uri;
                    image.EndInit();
                    return image;
                }
            }
            catch (Exception e)
            {
                log.Error(e);
                return null;
            }

            // Reached for an empty path. A load error returns null, so CopyImageLernmittel
            // reports failure instead of saving an icon.
            return LoadDefaultPicture();
        }

        #endregion
        /// <summary>
        /// An empty picture path yields the small delete icon, while a missing item picture
        /// yields Lernm3 below.
        /// </summary>
        private BitmapImage LoadDefaultPicture()
        {
            return InventoryBibliothek.helpers.Bitmap2BitmapImage(Resource1.delete_small);
        }
        /// <summary>
        /// Converts the Lernm3 resource again on every call. Unlike the status icons in
        /// GetErrorIcons, this default is not cached.
        /// </summary>
        private BitmapImage LoadDefaultLMPicture()
        {
            return InventoryBibliothek.helpers.Bitmap2BitmapImage(Resource1.Lernm3);
        }

        /// <summary>
        /// Pack URIs such as this one refer to resources compiled into the application assembly,
        /// not to files on disk.
        /// </summary>
        private BitmapImage LoadDefaultLehrerPicture()
        {
            return new BitmapImage(new Uri("pack://application:,,,/Images/PersonLehrer.png"));
        }

        /// <summary>
        /// Only "männlich", compared after ToLower, gives the male picture. Every other value,
        /// including "m", gives the female one. A null Geschlecht throws NullReferenceException.
        /// </summary>
        private BitmapImage LoadDefaultSchuelerPicture(Person schueler)
        {
            if (schueler.Geschlecht.ToLower() == "männlich")
                return new BitmapImage(new Uri("pack://application:,,,/Images/PersonM.png"));

            return new BitmapImage(new Uri("pack://application:,,,/Images/PersonW.png"));
        }

        /// <summary>
        /// Chooses the large default person picture. "männlich" or "m", compared in lower case,
        /// gives the male set, and every other value gives the female set. Within each set, an
        /// austrittsdatum whose year is below 2000 gives the plain picture and any later year gives
        /// the "Aus" variant. The person is cast to Schueler to read that date. For a Person that
        /// is not a Schueler, or one with a null Geschlecht, the exception is swallowed and the
        /// initial PersonWLarge picture is returned.
        /// </summary>
        private BitmapImage LoadDefaultSchuelerPictureLarge(Person schueler)
        {
            var myUri = new Uri("pack://application:,,,/Images/PersonWLarge.PNG");
            try
            {
                if ((schueler.Geschlecht.ToLower() == "männlich") || (schueler.Geschlecht.ToLower() == "m"))
                {
                    if (((Schueler)schueler).austrittsdatum.Year < 2000)
                    {
                        myUri = new Uri("pack://application:,,,/Images/PersonMLarge.PNG");
                    }
                    else
                    {
                        myUri = new Uri("pack://application:,,,/Images/PersonMLargeAus.PNG");
                    }
                }
                else
                {
                    if (((Schueler)schueler).austrittsdatum.Year < 2000)
                    {
                        myUri = new Uri("pack://application:,,,/Images/PersonWLarge.PNG");
                    }
                    else
                    {
                        myUri = new Uri("pack://application:,,,/Images/PersonWLargeAus.PNG");
                    }
                }
            }
            catch (Exception)
            {
            }
            return new BitmapImage(myUri);
        }

        /// <summary>
        /// Picks the mobile-transfer icon: 1 gives the export image, 2 the import image, and any
        /// other number, including 0 or negatives, gives V-icon.
        /// </summary>
        public BitmapImage LoadBU_MOBILVorgangPicture(int nummer)
        {
            Uri myFile;
            if (nummer == 1)
                myFile = new Uri("pack://application:,,,/Images/mobilExport.png");

            else if (nummer == 2)
                myFile = new Uri("pack://application:,,,/Images/mobilImport.jpg");
            else
                myFile = new Uri("pack://application:,,,/Images/V-icon.png");


            return new BitmapImage(myFile);
        }

        /// <summary>
        /// Writes every "LM" row of BU_Picture to pathDestination + filename + "." + fileending.
        /// The path is concatenated, so pathDestination needs a trailing separator. WriteAllBytes
        /// overwrites existing files. ToList loads all matching rows into memory before the first
        /// write. An exception stops the loop, leaves the files already written in place, is logged
        /// and gives false.
        /// </summary>
        public bool CopyBU_MOBILAllLMPictures(string pathDestination)
        {
            try
            {

                using (ModelDBInventory modelDb = new ModelDBInventory())
                {
                    modelDb.BU_Picture.Where(u => u.beschreibung == "LM").ToList().ForEach(s =>
                    {
                        System.IO.File.WriteAllBytes(pathDestination + s.filename + "." + s.fileending, s.picture);
                    });
                }
            }
            catch (Exception e)
            {
                log.Error(e);
                return false;
            }
            return true;
        }



        /// <summary>
        /// Returns the same V-icon picture for both values of aktiv, creating a new BitmapImage on
        /// each call.
        /// </summary>
        public BitmapImage GetImageAktiv(bool aktiv)
        {
            var myFile = new Uri("pack://application:,,,/Images/V-icon.png");
            return new BitmapImage(myFile);
        }
    }
}
