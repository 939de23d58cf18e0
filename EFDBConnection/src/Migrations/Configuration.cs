/*
 * Sets up Entity Framework migrations for three contexts, ModelDBStandalone, ModelDBInventory and
 * ModelDBInvLogIn, each with automatic migrations enabled. Each gets its own ContextKey, which
 * keeps their rows in the migrations history apart. Every Seed only calls the base, so no seed
 * data is added.
 */
using System.Data.Entity.Migrations;

namespace EFDBConnection.Migrations
{
	class Configuration : DbMigrationsConfiguration<ModelDBStandalone>
	{
		public Configuration()
		{
			AutomaticMigrationsEnabled = true;
			ContextKey = "EFDBConnection.ModelDBStandalone";
		}

		protected override void Seed(ModelDBStandalone context)
		{
			base.Seed(context);
		}
	}

	class ConfigurationDbInventory : DbMigrationsConfiguration<ModelDBInventory>
	{
		public ConfigurationDbInventory()
		{
			AutomaticMigrationsEnabled = true;
			ContextKey = "EFDBConnection.ModelDBInventory";
		}

		protected override void Seed(ModelDBInventory context)
		{
			base.Seed(context);
		}
	}

	class ConfigurationDbInventoryStartUp : DbMigrationsConfiguration<ModelDBInvLogIn>
	{
		public ConfigurationDbInventoryStartUp()
		{
			AutomaticMigrationsEnabled = true;
			ContextKey = "EFDBConnection.ModelDBInvLogIn";
		}

		protected override void Seed(ModelDBInvLogIn context)
		{
			base.Seed(context);
		}
	}
}
