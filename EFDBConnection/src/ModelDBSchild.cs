/*
 * EF6 context over Schild tables for students, their photos, religions, teachers and places,
 * opened with the static connection string.
 */
namespace EFDBConnection {
    using EFEntities;
    using System.Data.Entity;

    public class ModelDBSchild : DbContext
    {
        public static string myConnection { get; set; }
        public ModelDBSchild()
            : base (myConnection)
        {
        }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            // Turns off database initialization for this context, so EF neither creates nor
            // migrates this database.
            Database.SetInitializer<ModelDBSchild>(null);
            // Without pluralization, conventional table names equal the entity names instead of
            // their plural forms.
            modelBuilder.Conventions.Remove<System.Data.Entity.ModelConfiguration.Conventions.PluralizingTableNameConvention>();
        }

        public DbSet<SISchueler> DbSchueler { get; set; }
        public DbSet<SISchuelerFotos> DbSchuelerFoto { get; set; }
        public DbSet<SIReligion> DbReligion { get; set; }
        public DbSet<SILehrer> DbLehrer { get; set; }
        public DbSet<SIOrt> DbOrt { get; set; }
    }
}
