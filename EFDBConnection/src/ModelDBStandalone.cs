/*
 * EF6 context for standalone storage of students, teachers, classes, class membership and value
 * lists. It reads the static connection string and, on first use, migrates the schema to the
 * latest version through Configuration.
 */
namespace EFDBConnection {
    using EFDBConnection.Migrations;
    using EFEntities;
    using System.Data.Entity;
    using System.Data.Entity.Infrastructure;

    public class ModelDBStandalone : DbContext
    {
        public static string myConnection { get; set; }
        public ModelDBStandalone()
            : base (myConnection)
        {
            Database.SetInitializer(new MigrateDatabaseToLatestVersion<ModelDBStandalone, Configuration>());
        }

        /// <summary>
        /// Adds no mappings beyond the conventions the base applies.
        /// </summary>
        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            base.OnModelCreating(modelBuilder);
        }

        
        public DbSet<SASchueler> DbSchueler { get; set; }
        public DbSet<SALehrer> DbLehrer { get; set; }
        public DbSet<SAklassen> DbKlassen { get; set; }
        public DbSet<SAschueler_klassen> Dbschueler_in_klassen { get; set; }
        public DbSet<SAwerteliste> DBwerteliste { get; set; }
    }
}
