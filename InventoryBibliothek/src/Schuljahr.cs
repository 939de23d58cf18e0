namespace InventoryBibliothek
{
    /// <summary>
    /// A school year; extends the ASV client's year with the school/year row and the school id.
    /// </summary>
    public class Schuljahr : ASVApiClient.Schuljahr
    {
        public string SchuleSchuljahrId { get; set; }
        public string SchuleStammId { get; set; }
    }
}
