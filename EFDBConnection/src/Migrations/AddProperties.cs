/*
 * Adds the string columns ausweisnr and Erz1Mail to dbo.sa_schueler in Up; Down drops both again.
 */
using System.Data.Entity.Migrations;

namespace EFDBConnection.Migrations
{
	public class AddProperties : DbMigration
	{
		public override void Up()
		{
			AddColumn("dbo.sa_schueler", "ausweisnr", c => c.String());
			AddColumn("dbo.sa_schueler", "Erz1Mail", c => c.String());
		}

		public override void Down()
		{
			DropColumn("dbo.sa_schueler", "ausweisnr");
			DropColumn("dbo.sa_schueler", "Erz1Mail");
		}
	}
}
