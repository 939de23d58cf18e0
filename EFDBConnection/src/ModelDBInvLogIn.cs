/*
 * EF6 context for login destinations and users that opens the database named by a static
 * connection string, which must be set before the first instance is created. Each construction
 * registers a migrations initializer, so on first use the schema is brought to the latest
 * migration.
 */
namespace EFDBConnection {
    using EFDBConnection.Migrations;
    using EFEntities;
    using System.Data.Entity;
    using System.Data.Entity.Validation;

    public class ModelDBInvLogIn : DbContext
    {
        public static string myConnection { get; set; }
        public ModelDBInvLogIn()
            : base (myConnection)
        {
            Database.SetInitializer(new MigrateDatabaseToLatestVersion<ModelDBInvLogIn, ConfigurationDbInventoryStartUp>());
        }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            base.OnModelCreating(modelBuilder);
        }

        public DbSet<InvLgDestinations> DbLgDestinations { get; set; }
        public DbSet<InvLgDestinationsSchule> DbLgDestinationsSchule { get; set; }
        public DbSet<InvLgUsers> DbLgUsers { get; set; }
        public DbSet<InvLgUsersSchule> DbLgUsersDestinations { get; set; }
    }
}
