/*
 * Declares loading and storing images: print-list previews in nested lists, pictures of persons
 * and of titles by ISBN, images of mobile bookings by number, error icons, and copying pictures to
 * the database or a destination path.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media.Imaging;

namespace InterfacesService
{
    public interface IPictureProvider
    {
        List<List<Entities.DrucklistenVorschau>> GetDrucklistenIcons();
        BitmapImage LoadBU_MOBILVorgangPicture(int nummer);
        bool CopyImageLernmittel(string filePathname);
        BitmapImage GetImageSchuler(Entities.Person schueler);
        BitmapImage GetImageLernmittel(string isbn);
        bool SaveImageLernmittelToDB(BitmapImage img, string filename, string beschreibung);
        bool SaveImageLernmittelToDBsingleton(string myFile);
        bool CopyBU_MOBILAllLMPictures(string pathDestination);
        BitmapImage GetErrorIcons(InventoryBibliothek.enumErrorIcons ErrorIcons);
        string GetPathImagePerson(Entities.Person person);
    }
}
