/*
 * Supplies WPF images for people, for Lernmittel, for status icons and for a catalog of print
 * templates. File pictures are looked up by id or ISBN plus ".jpg" in folders read from the
 * BaseDBData given to the constructor. A missing file falls back to a default picture, either from
 * the application's pack resources or from a default.jpg file. Saving, copying and deleting
 * Lernmittel pictures write to or remove from the same folder that the readers use, so the two
 * sides must build names the same way. Icons are converted from GDI bitmap resources once and then
 * cached in fields. Exceptions are caught and passed to b.EM handlers, so callers get a default
 * image, null or false instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Windows.Interop;


using InventoryBibliothek;
using InventoryDBLib;
using InterfacesService;
using WpfInventory.Common.Properties;
using Entities;
using System.Data.SqlTypes;

namespace WpfInventory.Common.Services
{
    /// <summary>
    /// Implements IPictureProvider. Every member that builds a file path reads it from the b field
    /// on each call, so a change to those folder values takes effect on the next call.
    /// </summary>
    public class PictureProvider : IPictureProvider
    {
        /// <summary>
        /// Stored by the constructor and never reassigned in this class. If the constructor gets
        /// null, each method that reaches b throws a NullReferenceException, and so do the methods
        /// that read only pack resources' neighbours such as the Lernmittel loaders.
        /// </summary>
        private BaseDBData b = null;
        /// <summary>
        /// Lazily filled caches for GetErrorIcons. Each field stays null until its icon is first
        /// requested, then holds the converted image for every later call on this instance.
        /// </summary>
        BitmapImage deleteSmall = null;
        BitmapImage removeSmall = null;
        BitmapImage inputSmall = null;
        BitmapImage outputSmall = null;
        BitmapImage acceptSmall = null;

        /// <summary>
        /// Keeps the reference only; no file or resource is touched until a method is called.
        /// </summary>
        public PictureProvider(BaseDBData db)
        {
            this.b = db;
        }

        /// <summary>
        /// Bild einer Person aus dem Verzeichnis PicsP holen,
        /// fehlt es, wird das Standardbild der Person geliefert
        /// </summary>
        /// <param name="schueler"></param>
        /// <returns></returns>
        public BitmapImage GetImageSchuler(Entities.Person schueler)
        {
            string pathFile = "";
            // Person pictures are looked up as <Id>.jpg in the PicsP folder under
            // AllUsersBriririoPath. A missing file falls back to the large default picture.
            pathFile = b.AllUsersEstrellaPath + @"\PicsP\" + schueler.Id + ".jpg";
            // A file that exists but cannot be decoded makes LoadPictureFromFile return null. In
            // that case this method returns null, not the default picture.
            if (File.Exists(pathFile))
            {
                return LoadPictureFromFile(pathFile);
            }
            else
                return LoadDefaultSchuelerPictureLarge(schueler);
        }

        /// <summary>
        /// The id is ignored, so every teacher gets the same packaged default picture.
        /// </summary>
        public BitmapImage GetImageLehrer(string lehrerId)
        {
            return LoadDefaultLehrerPicture();
        }

        /// <summary>
        /// Picture path is the Lernmittel folder plus the ISBN after ClearISBN plus ".jpg". The
        /// result is null only when default.jpg is also missing from that folder.
        /// </summary>
        public BitmapImage GetImageLernmittel(string isbn)
        {
            try
            {
                // A null or empty ISBN skips the lookup and falls through to the default picture
                // returned at the end.
                if (!string.IsNullOrEmpty(isbn))
                {
                    // The folder string is concatenated without a separator. With a folder ending
                    // in "\Pics\" and a cleaned ISBN X, the file is "\Pics\X.jpg". Without the
                    // trailing backslash it would be "PicsX.jpg" next to the folder, so the folder
                    // value must end with one.
                    string fileNamePath = b._folderLernmittelPics + b.db.ClearISBN(isbn) + ".jpg";
                    if (File.Exists(fileNamePath))
                    {
                        return LoadPictureFromFile(fileNamePath);
                    }
                    else
                        return LoadDefaultLMPicture();
                }   
            }
            catch (Exception ex)
            {
                // After the exception is reported, control falls through to the default picture
                // below instead of rethrowing.
                b.EM.ErrorHandling(ex);
            }
            return LoadDefaultLMPicture();
        }

        /// <summary>
        /// Reads from the Temp subfolder. The ISBN is used exactly as passed, without ClearISBN, so
        /// the caller's string must match the temp file name character for character.
        /// </summary>
        public BitmapImage GetImageLernmittelFromTmp(string isbn)
        {
            try
            {
                string fileNamePath = b._folderLernmittelPics + @"Temp\" + isbn + ".jpg";
                if (File.Exists(fileNamePath))
                {
                    return LoadPictureFromFile(fileNamePath);
                }
                else
                    return LoadDefaultLMPicture();
            }
            catch (Exception ex)
            {
                // Same fallback as GetImageLernmittel, but the handler also receives a message
                // that carries the exception text.
                b.EM.ErrorHandling(ex, string.Format("Lernmittel Image File Error:{0}", ex.Message));
            }
            return LoadDefaultLMPicture();
        }

        /// <summary>
        /// Writes img as JPEG under the cleaned ISBN, which is the same name GetImageLernmittel
        /// looks for. It returns false only when an exception was caught.
        /// </summary>
        public bool SaveImageLernmittel(BitmapImage img, string ISBNfilename)
        {
            try
            {
                // A null image writes nothing, and the method still reaches the final return true.
                if (img != null)
                {
                    // FileMode.Create replaces any existing picture for the same cleaned ISBN. The
                    // using block closes the file even when encoding throws.
                    using (Stream imageStreamSource = new FileStream(b._folderLernmittelPics + b.db.ClearISBN(ISBNfilename) + ".jpg", FileMode.Create))
                    {
                        JpegBitmapEncoder encoder = new JpegBitmapEncoder();
                        // The encoder needs at least one frame before Save, so the image is
                        // wrapped in a BitmapFrame first.
                        encoder.Frames.Add(BitmapFrame.Create(img));
                        encoder.Save(imageStreamSource);
                    }
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Removes the picture file named by lernmittelId. No ClearISBN is applied, so to remove a
        /// file written by SaveImageLernmittel the caller must pass the already cleaned name.
        /// </summary>
        public void DeleteImageLernmittel(string lernmittelId)
        {
            try
            {
                // File.Delete does not throw when the file is absent. A missing directory, a bad
                // path or a locked file does throw, and that exception is reported below and not
                // rethrown.
                File.Delete(b._folderLernmittelPics+ lernmittelId + ".jpg");
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex);
            }
        }

        /// <summary>
        /// Returns a shared, cached BitmapImage for each known enum value. The same instance is
        /// handed out on every call, so callers should not change it.
        /// </summary>
        public BitmapImage GetErrorIcons(enumErrorIcons ErrorIcons)
        {
            switch (ErrorIcons)
            {
                // Every case follows one pattern: convert the GDI resource once, store it in its
                // field, then return the stored instance.
                case enumErrorIcons.missingLM:
                    if (deleteSmall == null)
                    {
                        deleteSmall = Bitmap2BitmapImage(Resources.delete_small);
                    }
                    return deleteSmall;

                case enumErrorIcons.removeedLM:
                    if (removeSmall == null)
                    {
                        removeSmall = Bitmap2BitmapImage(Resources.remove_small);
                    }
                    return removeSmall;
                case enumErrorIcons.Accept:
                    if (acceptSmall == null)
                    {
                        acceptSmall = Bitmap2BitmapImage(Resources.accept_small);
                    }
                    return acceptSmall;
                case enumErrorIcons.scannerCodeIn:
                    if (inputSmall == null)
                    {
                        inputSmall = Bitmap2BitmapImage(Resources.Input);
                    }
                    return inputSmall;
                case enumErrorIcons.scannerCodeOut:
                    if (outputSmall == null)
                    {
                        outputSmall = Bitmap2BitmapImage(Resources.Output);
                    }
                    return outputSmall;
                // InfoAccept reuses the acceptSmall cache, so whichever of Accept and InfoAccept
                // is requested first creates the image both of them return.
                case enumErrorIcons.InfoAccept:                   
                    if (acceptSmall == null)
                    {
                        acceptSmall = Bitmap2BitmapImage(Resources.accept_small);
                    }
                    return acceptSmall;
                // Any enum value without a case yields null, so callers must handle a null icon.
                default: return null;
            }
        }

        /// <summary>
        /// Returns the argument unchanged, null included.
        /// </summary>
        public BitmapImage WrapSourcePfadImage(BitmapImage resourceBitmap)
        {
            return resourceBitmap;
        }

        /// <summary>
        /// Builds a fixed catalog of print templates with preview pictures, categories and nested
        /// or simple navigation flags. It is rebuilt on every call, so each call converts every
        /// preview image again.
        /// </summary>
        public List<List<DrucklistenVorschau>> GetDrucklistenIcons()
        {
            // The result always holds exactly one inner list, which contains every entry.
            List<List<DrucklistenVorschau>> res = new List<List<DrucklistenVorschau>>();
            List<DrucklistenVorschau> di = new List<DrucklistenVorschau>();

            // Each entry has the same shape: an id for the constructor, a preview picture, a
            // Description, a RelativPath under "Listen\", a FileName that repeats the last part of
            // that path, a tooltip and a category.
            DrucklistenVorschau dl_1 = new DrucklistenVorschau(1);
            dl_1.Picture = helpers.Bitmap2BitmapImage(Resources.dl1);
            dl_1.Description = "Befehlstableau Ausgabe";
            dl_1.RelativPath = @"Listen\Befehlstableau Lehrmittelausgabe.lst";
            dl_1.FileName = "Befehlstableau Lehrmittelausgabe.lst";
            dl_1.DescriptionTooltip = "Befehlsliste Inventory Vorlage";
            dl_1.Kategorie = enumDrucklisteKategorie.Extra;
            di.Add(dl_1);
            DrucklistenVorschau dl_2 = new DrucklistenVorschau(2);
            dl_2.Picture = helpers.Bitmap2BitmapImage(Resources.dl2);
            dl_2.Description = "Befehlstableau Rückgabe";
            dl_2.RelativPath = @"Listen\Befehlstableau Lehrmittelrückgabe.lst";
            dl_2.FileName = "Befehlstableau Lehrmittelrückgabe.lst";
            dl_2.DescriptionTooltip = "Befehlsliste Inventory Vorlage";
            dl_2.Kategorie = enumDrucklisteKategorie.Extra;
            di.Add(dl_2);

            DrucklistenVorschau dl_3 = new DrucklistenVorschau(3);
            dl_3.Picture = helpers.Bitmap2BitmapImage(Resources.dl3);
            dl_3.Description = "Scanner-Codierungstest";
            dl_3.FileName = "Scanner Codierung.lst";
            dl_3.RelativPath = @"Listen\Scanner Codierung.lst";
            dl_3.DescriptionTooltip = "Scanner Codierungs Vorlage";
            dl_3.Kategorie = enumDrucklisteKategorie.Extra;
            di.Add(dl_3);

            DrucklistenVorschau dl_4 = new DrucklistenVorschau(4);//id=4
            dl_4.Picture = helpers.Bitmap2BitmapImage(Resources.dl4);
            dl_4.Description = "Lernmittel Übersicht (Auswahl)";
            dl_4.RelativPath = @"Listen\Lernmittel.lst";
            dl_4.FileName = "Lernmittel.lst";
            dl_4.DescriptionTooltip = "Alle Lernmittel des Schülers";
            dl_4.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_4);

            DrucklistenVorschau dl_5 = new DrucklistenVorschau(5);//id=5
            dl_5.Picture = helpers.Bitmap2BitmapImage(Resources.dl5);
            dl_5.Description = "Schüler mit seinen Lernmitteln";
            dl_5.RelativPath = @"Listen\alleLernmitteldesSchuelers.lst";
            dl_5.FileName = "alleLernmitteldesSchuelers.lst";
            dl_5.DescriptionTooltip = "Alle Lernmittel des Schülers";
            dl_5.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_5);

            DrucklistenVorschau dl_6 = new DrucklistenVorschau(6);//id=6
            dl_6.Picture = helpers.Bitmap2BitmapImage(Resources.dl6);
            dl_6.Description = "Lernmittel der Personen";
            dl_6.RelativPath = @"Listen\alleLernmitteldesSchuelers2.lst";
            dl_6.FileName = "alleLernmitteldesSchuelers2.lst";
            dl_6.DescriptionTooltip = "Alle Lernmittel des Schülers";
            dl_6.Kategorie = enumDrucklisteKategorie.Gast;
            // BedarfNav is set only on some entries. The others keep whatever value the
            // DrucklistenVorschau constructor gives them.
            dl_6.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_6);

            DrucklistenVorschau dl_7 = new DrucklistenVorschau(7);//id=7
            dl_7.Picture = helpers.Bitmap2BitmapImage(Resources.dl7);
            dl_7.Description = "Die in der Klasse vergebenen Lernmittel";
            dl_7.RelativPath = @"Listen\alleLernmittelderKlasse.lst";
            dl_7.FileName = "alleLernmittelderKlasse.lst";
            dl_7.Kategorie = enumDrucklisteKategorie.Klassen;
            dl_7.DescriptionTooltip = "Alle Lernmittel die an Personen der Klasse verliehen sind";
            dl_7.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_7);

            DrucklistenVorschau dl_8 = new DrucklistenVorschau(8);//id=8
            dl_8.Picture = helpers.Bitmap2BitmapImage(Resources.dl8);
            dl_8.Description = "Etiketten des Lernmittels (alle)";
            dl_8.RelativPath = @"Listen\LabelLernmittel.lbl";
            dl_8.FileName = "LabelLernmittel.lbl";
            dl_8.DescriptionTooltip = "Alle Exemplare mit Etikettendruck = J/N";
            dl_8.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_8);

            // Entries 8, 22 and 25 all point at LabelLernmittel.lbl. Only their id, Description,
            // tooltip and picture tell them apart.
            DrucklistenVorschau dl_22 = new DrucklistenVorschau(22);
            dl_22.Picture = helpers.Bitmap2BitmapImage(Resources.dl22);
            dl_22.Description = "Etiketten ungedruckt(neu hinzugefügte)";
            dl_22.RelativPath = @"Listen\LabelLernmittel.lbl";
            dl_22.FileName = "LabelLernmittel.lbl";
            dl_22.DescriptionTooltip = "Nur die bislang noch nicht gedruckten Etiketten";
            dl_22.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_22);

            DrucklistenVorschau dl_25 = new DrucklistenVorschau(25);
            // Reuses the preview picture of entry 8.
            dl_25.Picture = helpers.Bitmap2BitmapImage(Resources.dl8);
            dl_25.Description = "Etiketten für Exemplare";
            dl_25.RelativPath = @"Listen\LabelLernmittel.lbl";
            dl_25.FileName = "LabelLernmittel.lbl";
            dl_25.DescriptionTooltip = "Alle Exemplare mit Etikettendruck = N";
            dl_25.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_25);

            DrucklistenVorschau dl_9 = new DrucklistenVorschau(9);
            dl_9.Picture = helpers.Bitmap2BitmapImage(Resources.dl9);
            dl_9.Description = "Lehrer mit Lernmitteln";
            dl_9.RelativPath = @"Listen\alleLernmitteldesLehrers.lst";
            dl_9.FileName = "alleLernmitteldesLehrers.lst";
            dl_9.DescriptionTooltip = "Übersicht für die Lernmittel des Lehrers";
            dl_9.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_9);

            DrucklistenVorschau dl_10 = new DrucklistenVorschau(10);
            dl_10.Picture = helpers.Bitmap2BitmapImage(Resources.dl10);
            dl_10.Description = "Statistik Lernmittel";
            dl_10.RelativPath = @"Listen\alleLernmittelStatistik.lst";
            dl_10.FileName = "alleLernmittelStatistik.lst";
            dl_10.DescriptionTooltip = "Statistik für Lernmittel";
            dl_10.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_10);

            DrucklistenVorschau dl_11 = new DrucklistenVorschau(11);//id=11
            dl_11.Picture = helpers.Bitmap2BitmapImage(Resources.dl11);
            dl_11.Description = "Logbuch Lernmittel";
            dl_11.RelativPath = @"Listen\LogBuchLM.lst";
            dl_11.FileName = "LogBuchLM.lst";
            dl_11.DescriptionTooltip = "Übersicht für das Logbuch eines Lernmittels";
            dl_11.Kategorie = enumDrucklisteKategorie.Logbuch;
            di.Add(dl_11);

            DrucklistenVorschau dl_12 = new DrucklistenVorschau(12);
            dl_12.Picture = helpers.Bitmap2BitmapImage(Resources.dl12);
            dl_12.Description = "Klasse mit Schülern";
            dl_12.RelativPath = @"Listen\Schueler.lst";
            dl_12.FileName = "Schueler.lst";
            dl_12.DescriptionTooltip = "Klasse mit Schülern";
            dl_12.Kategorie = enumDrucklisteKategorie.Klassen;
            dl_12.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_12);

            DrucklistenVorschau dl_14 = new DrucklistenVorschau(14);
            dl_14.Picture = helpers.Bitmap2BitmapImage(Resources.dl14);
            dl_14.Description = "Pakete";
            dl_14.RelativPath = @"Listen\Pakete.lst";
            dl_14.FileName = "Pakete.lst";
            dl_14.DescriptionTooltip = "Übersicht für Pakete";
            dl_14.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            di.Add(dl_14);

            DrucklistenVorschau dl_17 = new DrucklistenVorschau(17);
            dl_17.Picture = helpers.Bitmap2BitmapImage(Resources.dl17);
            dl_17.Description = "Klassen Barcode";
            dl_17.RelativPath = @"Listen\Klassen.lst";
            dl_17.FileName = "Klassen.lst";
            dl_17.DescriptionTooltip = "Einfache Liste KlassenID und Barcode";
            dl_17.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            dl_17.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_17);

            DrucklistenVorschau dl_18 = new DrucklistenVorschau(18);
            dl_18.Picture = helpers.Bitmap2BitmapImage(Resources.dl18);
            dl_18.Description = "Kaufliste";
            dl_18.RelativPath = @"Listen\KauflisteSchueler.lst";
            dl_18.FileName = "KauflisteSchueler.lst";
            dl_18.DescriptionTooltip = "Die gekauften Lernmittel der Schüler";
            dl_18.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_18);

            DrucklistenVorschau dl_19 = new DrucklistenVorschau(19);
            dl_19.Picture = helpers.Bitmap2BitmapImage(Resources.dl19);
            dl_19.Description = "Leihliste";
            dl_19.RelativPath = @"Listen\LeihlisteSchueler.lst";
            dl_19.FileName = "LeihlisteSchueler.lst";
            dl_19.DescriptionTooltip = "Die geliehenen Lernmittel der Schüler";
            dl_19.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_19);

            DrucklistenVorschau dl_20 = new DrucklistenVorschau(20);
            dl_20.Picture = helpers.Bitmap2BitmapImage(Resources.dl20);
            dl_20.Description = "Gutscheinliste";
            dl_20.RelativPath = @"Listen\GutscheinlisteSchueler.lst";
            dl_20.FileName = "GutscheinlisteSchueler.lst";
            dl_20.DescriptionTooltip = "Gutscheinliste für Lernmittel";
            dl_20.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_20);

            DrucklistenVorschau dl_29 = new DrucklistenVorschau(29);
            dl_29.Picture = helpers.Bitmap2BitmapImage(Resources.dl20);
            dl_29.Description = "Mahnung";
            dl_29.RelativPath = @"Listen\MahnungSchueler.lst";
            dl_29.FileName = "MahnungSchueler.lst";
            dl_29.DescriptionTooltip = "Mahnung für Schüler mit nicht zurückgegebenen Lernmittel";
            dl_29.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_29);

            DrucklistenVorschau dl_16 = new DrucklistenVorschau(16);
            dl_16.Picture = helpers.Bitmap2BitmapImage(Resources.dl16);
            dl_16.Description = "Klasse mit Schülern mit Lernmitteln";
            dl_16.RelativPath = @"Listen\alleLernmitteldesSchuelers3.lst";
            dl_16.FileName = "alleLernmitteldesSchuelers3.lst";
            dl_16.DescriptionTooltip = "Alle Schüler der Klasse mit ihren Lernmitteln";
            dl_16.Kategorie = enumDrucklisteKategorie.Klassen;
            dl_16.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_16);

            DrucklistenVorschau dl_21 = new DrucklistenVorschau(21);
            dl_21.Picture = helpers.Bitmap2BitmapImage(Resources.dl21);
            dl_21.Description = "Klasse mit Schülern mit Lernmittel Einzelblatt";
            dl_21.RelativPath = @"Listen\alleLernmitteldesSchuelersUndPaket.lst";
            dl_21.FileName = "alleLernmitteldesSchuelersUndPaket.lst";
            dl_21.DescriptionTooltip = "Alle Schüler der Klasse mit Paket";
            dl_21.Kategorie = enumDrucklisteKategorie.Klassen;
            dl_21.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_21);

            // Entries 4, 23 and 24 share Lernmittel.lst, and 23 and 24 also share one preview
            // picture.
            DrucklistenVorschau dl_23 = new DrucklistenVorschau(23);
            dl_23.Picture = helpers.Bitmap2BitmapImage(Resources.dl23);
            dl_23.Description = "Inventur markiert";
            dl_23.RelativPath = @"Listen\Lernmittel.lst";
            dl_23.FileName = "Lernmittel.lst";       
            dl_23.DescriptionTooltip = "Übersicht für Lernmittel die bei der Inventur gezählt sind";
            dl_23.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            di.Add(dl_23);

            DrucklistenVorschau dl_24 = new DrucklistenVorschau(24);
            dl_24.Picture = helpers.Bitmap2BitmapImage(Resources.dl23);
            dl_24.Description = "Inventur nicht markiert";
            dl_24.RelativPath = @"Listen\Lernmittel.lst";
            dl_24.FileName = "Lernmittel.lst";
            dl_24.DescriptionTooltip = "Übersicht für Lernmittel";
            dl_24.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            di.Add(dl_24);         

            DrucklistenVorschau dl_15 = new DrucklistenVorschau(15);
            dl_15.Picture = helpers.Bitmap2BitmapImage(Resources.dl15);
            dl_15.Description = "Lernmittel mit allen Leihnehmern";
            dl_15.RelativPath = @"Listen\AusgegebenesLManSchuelerKlasse.lst";
            dl_15.FileName = "AusgegebenesLManSchuelerKlasse.lst";
            dl_15.DescriptionTooltip = "Übersicht für Lernmittel innerhalb einer Klasse";
            dl_15.Kategorie = enumDrucklisteKategorie.Klassen;
            dl_15.BedarfNav = enumDrucklisteBedarfNav.Verschachtelt;
            di.Add(dl_15);

            DrucklistenVorschau dl_26 = new DrucklistenVorschau(29);
            dl_26.Picture = helpers.Bitmap2BitmapImage(Resources.dl27);
            dl_26.Description = "Gäste/Praktikantenliste";
            dl_26.RelativPath = @"Listen\Praktikanten.lst";
            dl_26.FileName = "Praktikanten.lst";
            dl_26.DescriptionTooltip = "Liste aller Gäste";
            dl_26.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_26);

            // From here the variable suffixes and the constructor ids differ: dl_27 is entry 26,
            // dl_28 is entry 27 and dl_29b is entry 28.
            DrucklistenVorschau dl_27 = new DrucklistenVorschau(26);
            dl_27.Picture = helpers.Bitmap2BitmapImage(Resources.dl24);
            dl_27.Description = "Ausweis außen";
            dl_27.RelativPath = @"Listen\SchuelerAusweisAusen.lbl";
            dl_27.FileName = "SchuelerAusweisAusen.lbl";
            dl_27.DescriptionTooltip = "Vorlage für Schülerausweise";
            dl_27.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            di.Add(dl_27);

            DrucklistenVorschau dl_28 = new DrucklistenVorschau(27);
            dl_28.Picture = helpers.Bitmap2BitmapImage(Resources.dl25);
            dl_28.Description = "Ausweis innen";
            dl_28.RelativPath = @"Listen\SchuelerAusweisInnen.lbl";
            dl_28.FileName = "SchuelerAusweisInnen.lbl";
            dl_28.DescriptionTooltip = "Schüler Ausweis Innenseite";
            dl_28.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            di.Add(dl_28);

            DrucklistenVorschau dl_29b = new DrucklistenVorschau(28);
            dl_29b.Picture = helpers.Bitmap2BitmapImage(Resources.dl26);
            dl_29b.Description = "Ausweis Id vorne";
            dl_29b.RelativPath = @"Listen\SchuelerAusweisIdVorne.lbl";
            dl_29b.FileName = "SchuelerAusweisIdVorne.lbl";
            dl_29b.DescriptionTooltip = "Schülerausweis Id";
            dl_29b.Kategorie = enumDrucklisteKategorie.LernmittelPakete;
            di.Add(dl_29b);

            DrucklistenVorschau dl_30 = new DrucklistenVorschau(30);
            dl_30.Picture = helpers.Bitmap2BitmapImage(Resources.dl28);
            dl_30.Description = "Verkaufte Lernmittel";
            dl_30.RelativPath = @"Listen\alleLernmittelVerkauft.lst";
            dl_30.FileName = "alleLernmittelVerkauft.lst";
            dl_30.DescriptionTooltip = "Liste aller verkauften Lernmittel";
            dl_30.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_30);

            DrucklistenVorschau dl_31 = new DrucklistenVorschau(31);
            dl_31.Picture = helpers.Bitmap2BitmapImage(Resources.dl28);
            dl_31.Description = "Verschwundene Lernmittel";
            dl_31.FileName = "alleLernmittelVerschwunden.lst";
            dl_31.RelativPath = @"Listen\alleLernmittelVerschwunden.lst";
            dl_31.DescriptionTooltip = "Liste aller verschwundenen Lernmittel";
            dl_31.Kategorie = enumDrucklisteKategorie.Lernmittel;
            di.Add(dl_31);

            DrucklistenVorschau dl_32 = new DrucklistenVorschau(32);
            dl_32.Picture = helpers.Bitmap2BitmapImage(Resources.dl28);
            dl_32.Description = "Haftschein";
            dl_32.RelativPath = @"Listen\Haftschein.lst";
            dl_32.FileName = "Haftschein.lst";
            dl_32.DescriptionTooltip = "Haftschein Schüler für Lernmittel";
            dl_32.Kategorie = enumDrucklisteKategorie.Gast;
            di.Add(dl_32);

            DrucklistenVorschau dl_46 = new DrucklistenVorschau(46);
            dl_46.Picture = helpers.Bitmap2BitmapImage(Resources.dl1);
            dl_46.Description = "Log Person";
            dl_46.RelativPath = @"Listen\LogBuchungenPerson.lst";
            dl_46.FileName = "LogBuchungenPerson.lst";
            dl_46.DescriptionTooltip = "Erstellt eine Übersicht für die Logbücher der jeweiligen Person";
            dl_46.Kategorie = enumDrucklisteKategorie.Logbuch;
            di.Add(dl_46);

            DrucklistenVorschau dl_47 = new DrucklistenVorschau(47);
            dl_47.Picture = helpers.Bitmap2BitmapImage(Resources.dl1);
            dl_47.Description = "Logbuch";
            dl_47.RelativPath = @"Listen\LogBuch.lst";
            dl_47.FileName = "LogBuch.lst";
            dl_47.DescriptionTooltip = "Erstellt eine Übersicht für die Logbücher";
            dl_47.Kategorie = enumDrucklisteKategorie.Logbuch;
            di.Add(dl_47);

            DrucklistenVorschau dl_49 = new DrucklistenVorschau(49);
            dl_49.Picture = helpers.Bitmap2BitmapImage(Resources.dl1);
            dl_49.Description = "Mahnung verkaufte Lernmittel";
            dl_49.RelativPath = @"Listen\MahnungPersonVerkauf.lst";
            dl_49.FileName = "MahnungPersonVerkauf.lst";
            dl_49.DescriptionTooltip = "Listet die an eine Person verkauften Lernmittel auf";
            dl_49.Kategorie = enumDrucklisteKategorie.Gast;
            dl_49.BedarfNav = enumDrucklisteBedarfNav.Einfach;
            di.Add(dl_49);

            DrucklistenVorschau dl_50 = new DrucklistenVorschau(50);
            // These two resources go to the byte-array converter, not the Bitmap converter that
            // the earlier entries use.
            dl_50.Picture = helpers.ConvertByteArrayToBitmapImage(Resources.Dl50);
            dl_50.Description = "IPad Rückgabe";
            dl_50.RelativPath = @"Listen\IPadrueckgabe.lst";
            dl_50.FileName = "IPadrueckgabe.lst";
            dl_50.DescriptionTooltip = "Rückgabeformular für elektronische Geräte welche der Schüler unterzeichnet";
            dl_50.Kategorie = enumDrucklisteKategorie.Gast;
            dl_50.BedarfNav = enumDrucklisteBedarfNav.Einfach;
            di.Add(dl_50);

            DrucklistenVorschau dl_51 = new DrucklistenVorschau(51);
            dl_51.Picture = helpers.ConvertByteArrayToBitmapImage(Resources.dl51);
            dl_51.Description = "Schülerliste QR-Code";
            dl_51.RelativPath = @"Listen\SchuelerQR.lst";
            dl_51.FileName = "SchuelerQR.lst";
            dl_51.DescriptionTooltip = "Liste für Schüler mit QR-Code(2-D) für Handyscan";
            dl_51.Kategorie = enumDrucklisteKategorie.Gast;
            dl_51.BedarfNav = enumDrucklisteBedarfNav.Einfach;
            di.Add(dl_51);

            // The second OrderBy is a stable sort, so the final order is by Kategorie, and within
            // a category by Description. For example, the three Extra entries come out as
            // "Befehlstableau Ausgabe", "Befehlstableau Rückgabe", "Scanner-Codierungstest".
            res.Add(di.OrderBy(s=>s.Description).OrderBy(s=>s.Kategorie).ToList());         
            return res;
        }

        /// <summary>
        /// Converts a WPF image to a GDI+ Bitmap by encoding it as BMP into memory and constructing
        /// the Bitmap from that stream.
        /// </summary>
        private Bitmap BitmapImage2Bitmap(BitmapImage bitmapImage)
        {
            using (MemoryStream outStream = new MemoryStream())
            {
                BmpBitmapEncoder enc = new BmpBitmapEncoder();
                enc.Frames.Add(BitmapFrame.Create(bitmapImage));
                enc.Save(outStream);
                return new Bitmap(outStream);
            }
        }

        /// <summary>
        /// Converts a GDI+ Bitmap to a WPF BitmapImage. It goes through a native HBITMAP, then a
        /// BitmapSource, then JPEG bytes. GetErrorIcons relies on this method.
        /// </summary>
        private BitmapImage Bitmap2BitmapImage(System.Drawing.Bitmap bitmap)
        {
            // GetHbitmap allocates a native GDI object. The finally block frees it whether or not
            // the conversion throws.
            IntPtr hBitmap = bitmap.GetHbitmap();
            try
            {
                // No palette, the whole bitmap and no resizing are passed, so the source keeps the
                // original size.
                BitmapSource ImageSource = Imaging.CreateBitmapSourceFromHBitmap(
                                           hBitmap,
                                           IntPtr.Zero,
                                           Int32Rect.Empty,
                                           BitmapSizeOptions.FromEmptyOptions());

                // CreateBitmapSourceFromHBitmap does not return a BitmapImage. Encoding to JPEG
                // and decoding again is how a BitmapImage is produced.
                JpegBitmapEncoder enc = new JpegBitmapEncoder();
                System.IO.MemoryStream outStream = new MemoryStream();
                BitmapImage bImg = new BitmapImage();

                enc.Frames.Add(BitmapFrame.Create(ImageSource));
                enc.Save(outStream);
                bImg.BeginInit();

                // The bytes are copied into a new stream, so closing outStream below does not
                // affect the stream the image reads from.
                bImg.StreamSource = new MemoryStream(outStream.ToArray());
                bImg.EndInit();

                outStream.Close();

                return bImg;
            }
            finally
            {
                // DeleteObject releases the handle from GetHbitmap. Without it, every call would
                // leave one GDI object allocated.
                NativeMethods.DeleteObject(hBitmap);
            }
        }

        /// <summary>
        /// Builds a GDI+ Image from raw bytes through an in-memory stream.
        /// </summary>
        private Image byteArrayToImage(byte[] byteArrayIn)
        {
            return Image.FromStream(new MemoryStream(byteArrayIn));
        }

        /// <summary>
        /// Decodes raw image bytes into a WPF BitmapSource.
        /// </summary>
        public BitmapSource ByteToBitmapSource(byte[] image)
        {
            BitmapImage bitmap = new BitmapImage();
            using (MemoryStream stream = new MemoryStream(image))
            {
                stream.Seek(0, SeekOrigin.Begin);
                bitmap.BeginInit();
                bitmap.StreamSource = stream;
                // With OnLoad the image is fully decoded during EndInit, so the stream can be
                // disposed when the using block ends. The option has to be set before EndInit.
                bitmap.CacheOption = BitmapCacheOption.OnLoad;
                bitmap.EndInit();
            }
            return bitmap;
        } 

        /// <summary>
        /// filepathname = b.AllUsersBriririoPath + @"\Lehrmittel\Bilder\Temp\" + fullisbn + ".jpg" 
        /// </summary>
        public bool CopyImageLernmittel(string filePathname)
        {
            // Copies a picture into the Lernmittel folder under the file's base name. It returns
            // the result of SaveImageLernmittel, false if the load fails, and false on any
            // exception.
            try
            {
                BitmapImage img = LoadPictureFromFile(filePathname);
                if (img != null)
                {
                    // Example: "C:\x\Temp\9783.jpg" splits on '\' into parts whose last is
                    // "9783.jpg". Removing ".jpg" leaves "9783", which is then saved as a
                    // cleaned-ISBN JPEG. Replace is case-sensitive, so a name ending in ".JPG"
                    // keeps that ending.
                    string[] ss = filePathname.Split(new char[] { '\\' });
                    string ss2 = ss[ss.Length - 1];
                    ss2 = ss2.Replace(".jpg", "");
                    if (!string.IsNullOrEmpty(ss2))
                    {
                        return SaveImageLernmittel(img, ss2);
                    }
                }
                else
                    return false;
            }
            catch (Exception ex)
            {
                // Reported through the silent handler, unlike the Save and Get methods above.
                b.EM.ErrorHandlingSilent(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Loads a picture from a path and returns null, after a silent report, if reading or
        /// decoding fails.
        /// </summary>
        private BitmapImage LoadPictureFromFile(string myFile)
        {
            try
            {
                // RelativeOrAbsolute lets an absolute Windows path such as "C:\a.jpg" become a
                // file URI while still accepting a relative string.
                Uri bmUri = new Uri(myFile, UriKind.RelativeOrAbsolute);
                BitmapImage bmp = new BitmapImage();
                bmp.BeginInit();
                // OnLoad reads the whole file during EndInit and then releases it. That keeps the
                // file unlocked, so SaveImageLernmittel can overwrite it and DeleteImageLernmittel
                // can remove it while the image is displayed.
                bmp.CacheOption = BitmapCacheOption.OnLoad;
                bmp.UriSource = bmUri;
                bmp.EndInit();
                return bmp;
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex);
            }
            return null;
        }

        /// <summary>
        /// Loads default.jpg from the Lernmittel folder, or returns null with an info message when
        /// that file is absent.
        /// </summary>
        private BitmapImage LoadDefaultLMPicture()
        {
            BitmapImage bmp = null;
            if (File.Exists(b._folderLernmittelPics + @"default.jpg"))
            {
                // The single-argument Uri constructor requires an absolute path, so the folder
                // value must be absolute here. Unlike LoadPictureFromFile, no cache option is set.
                bmp = new BitmapImage(new Uri(b._folderLernmittelPics + @"default.jpg"));
            }
            else
                b.EM.InfoHandlingSilent("Lernmittel Default Image File Not Found");
            return bmp;
        }

        /// <summary>
        /// A pack URI with the application authority refers to a resource built into the
        /// application. No file system access takes place.
        /// </summary>
        private BitmapImage LoadDefaultLehrerPicture()
        {
            return new BitmapImage(new Uri(@"pack://application:,,,/Images/PersonLehrer.png"));
        }

        /// <summary>
        /// Picks the small female picture when Geschlecht, lower-cased, equals "weiblich", and the
        /// male picture for any other value, including an empty one. A null Geschlecht throws a
        /// NullReferenceException from ToLower.
        /// </summary>
        private BitmapImage LoadDefaultSchuelerPicture(Entities.Person schueler)
        {
            Uri res;
            if (schueler.Geschlecht.ToLower() == "weiblich")
                res = new Uri(@"pack://application:,,,/Images/PersonW.png");
            else
                res = new Uri(@"pack://application:,,,/Images/PersonM.png");
            return new BitmapImage(res);
        }

        /// <summary>
        /// Same gender rule as the small variant, with the large pictures. GetImageSchuler uses it
        /// as its fallback.
        /// </summary>
        private BitmapImage LoadDefaultSchuelerPictureLarge(Entities.Person schueler)
        {
            Uri res;
            if (schueler.Geschlecht.ToLower() == "weiblich")
                res = new Uri(@"pack://application:,,,/Images/PersonWLarge.PNG");
            else
                res = new Uri(@"pack://application:,,,/Images/PersonMLarge.PNG");
            return new BitmapImage(res);
        }

        /// <summary>
        /// 1 gives the export picture, 2 gives the import picture, and every other number,
        /// including 0 and negatives, gives V-icon.png.
        /// </summary>
        public BitmapImage LoadBU_MOBILVorgangPicture(int nummer)
        {
            Uri res;
            if (nummer == 1)
                res = new Uri(@"pack://application:,,,/Images/mobilExport.png");
            else if (nummer == 2)
                res = new Uri(@"pack://application:,,,/Images/mobilImport.jpg");
            else
                res = new Uri(@"pack://application:,,,/Images/V-icon.png");
            return new BitmapImage(res);
        }

        /// <summary>
        /// Always returns an empty string.
        /// </summary>
        public string GetPathImagePerson(Entities.Person person)
        {
            return "";
        }

        /// <summary>
        /// Returns false without copying anything.
        /// </summary>
        public bool CopyBU_MOBILAllLMPictures(string pathDestination)
        {
            return false;
        }

        /// <summary>
        /// Returns false without storing anything.
        /// </summary>
        public bool SaveImageLernmittelToDB(BitmapImage img, string filename, string beschreibung)
        {
            return false;
        }

        /// <summary>
        /// Returns false without reading the file.
        /// </summary>
        public bool SaveImageLernmittelToDBsingleton(string myFile)
        {
            return false;
        }

        /// <summary>
        /// The argument is ignored, and the same V-icon picture is returned for both true and
        /// false.
        /// </summary>
        public BitmapImage GetImageAktiv(bool aktiv)
        {
            return new BitmapImage(new Uri(@"pack://application:,,,/Images/V-icon.png"));
        }
    }
}
