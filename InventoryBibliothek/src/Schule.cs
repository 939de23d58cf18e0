using System.Windows.Media.Imaging;

namespace InventoryBibliothek
{
    /// <summary>
    /// A school as the program selects it; extends the ASV client's school with its
    /// school-year link, login connection strings and logo.
    /// </summary>
    public class Schule : ASVApiClient.Schule
    {
        public string Dienststellenname { get; set; }
        public string SchuleSchuljahrID { get; set; }
        public string ConnectionStrASVDBLogin { get; set; }
        public string ConnectionStrInventoryDBLogin { get; set; }

        // kept as object so the class loads where WPF is missing
        private object _logo;
        public BitmapImage Logo { get { return (BitmapImage)_logo; } set { _logo = value; } }
    }
}
