/*
 * EF6 context over the inventory tables: items, copies, groups, packages, places, users, roles,
 * options and more. The update classes in UpdateDB open it in using blocks, change tracked
 * entities and then call SaveChanges.
 */
namespace EFDBConnection {
    using EFDBConnection.Migrations;
    using EFEntities;
    using System.Data.Entity;
    using System.Data.Entity.Infrastructure;
    using System.Data.Entity.Migrations;

    public class ModelDBInventory : DbContext
    {
        /// <summary>
        /// Shared by every instance in the process and passed unchanged to the DbContext base
        /// constructor, so it must be assigned before the first ModelDBInventory is created.
        /// </summary>
        public static string myConnection { get; set; }

        public ModelDBInventory()
            : base (myConnection)
        {
            // Registers the migrations initializer for this context type on every construction; EF
            // runs it once per application domain when the context is first used, applying pending
            // migrations from ConfigurationDbInventory.
            Database.SetInitializer(new MigrateDatabaseToLatestVersion<ModelDBInventory, ConfigurationDbInventory>());
        }

        public DbSet<est_lernmittel> BU_Besta { get; set; }
        public DbSet<est_exemplar> BU_Indi { get; set; }
        public DbSet<est_Gruppe> BU_Gruppe { get; set; }
        public DbSet<est_Gruppe_Personen> BU_Gruppe_Personen { get; set; }
        public DbSet<est_praktikant> BU_Praktikant { get; set; }
        public DbSet<est_Paket> BU_Paket { get; set; }
        public DbSet<est_pakete_sort> BU_Paket_Lernmittel_sort { get; set; }
        public DbSet<est_Druckliste> BU_Druckliste { get; set; }
        public DbSet<est_dokumente> BU_Dokumente { get; set; }
        public DbSet<est_config> BU_Config { get; set; }
        public DbSet<est_Picture> BU_Picture { get; set; }

        public DbSet<est_Ort> BU_Ort { get; set; }
        public DbSet<est_Orte_Art> BU_Orte_Art { get; set; }
        public DbSet<est_Mahnwesen> BU_Mahnwesen { get; set; }
        public DbSet<est_Log> BU_Log { get; set; }

        public DbSet<est_Schulart> BU_Schulart { get; set; }
        public DbSet<est_Fach> BU_Fach { get; set; }
        public DbSet<est_Profil> BU_Profil { get; set; }
        public DbSet<est_Jahrgang> BU_Jahrgang { get; set; }


        public DbSet<est_Users> BU_Users { get; set; }
        public DbSet<est_User_Role> BU_User_Role { get; set; }
        public DbSet<est_lizenzen> BU_lizenzen { get; set; }
        public DbSet<est_Mobil> BU_Mobil { get; set; }
        public DbSet<est_Optionen> BU_Optionen { get; set; }
        public DbSet<est_Update> BU_Update { get; set; }
        public DbSet<est_Datensicherung> BU_Datensicherung { get; set; }
    }
}
