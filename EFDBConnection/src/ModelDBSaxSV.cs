/*
 * Minimal EF6 context that exposes only SaxSchueler rows, opened with the static connection
 * string.
 */
namespace EFDBConnection {
    using EFEntities;
    using System.Data.Entity;

    public class ModelDBSaxSV : DbContext
    {
        public static string myConnection { get; set; }
        public ModelDBSaxSV()
            : base (myConnection)
        {
        }

        public DbSet<SaxSchueler> DbSchueler { get; set; }
    }
}
