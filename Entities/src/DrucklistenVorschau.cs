/*
 * Describes one print-list entry for preview: its position id and separate database id, a picture,
 * texts, a path and file name, a category, a version, two print options and the list content as
 * bytes. The constructor fixes the caller's Id and sets BedarfNav to noBedarf, so every entry
 * starts with that value until changed.
 */
using InventoryBibliothek;
using Microsoft.Win32;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace Entities
{
    public class DrucklistenVorschau
    {
        public DrucklistenVorschau(int u_Id)
        {
            // Id is the value the caller passes in; IdDB is a separate number that stays 0 until
            // set.
            Id = u_Id;
            BedarfNav = enumDrucklisteBedarfNav.noBedarf;
        }

        int _Id;

        public int Id { get => _Id; set => _Id = value; }

        int _IdDB;

        public int IdDB { get => _IdDB; set => _IdDB = value; }

        BitmapImage _Picture;

        public BitmapImage Picture { get => _Picture; set => _Picture = value; }

        public string Description { get; set; }
        public string DescriptionTooltip { get; set; }
        public string RelativPath { get; set; }

        public string FileName { get; set; }
        public enumDrucklisteKategorie Kategorie { get; set; }

        public enumDrucklisteBedarfNav BedarfNav { get; set; }
        public int version { get; set; }


        public bool printWithDesigner { get; set; }
        /// <summary>
        /// Defaults to false, as does printWithDesigner since it is a bool.
        /// </summary>
        public bool printThumbnail { get; set; } = false;
        byte[] druckliste;
        public byte[] Druckliste { get => druckliste; set => druckliste = value; }
    }
}
