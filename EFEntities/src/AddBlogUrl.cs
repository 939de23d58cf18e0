/*
 * Entity Framework migration that adds a string Url column to dbo.Blogs, with Down undoing Up.
 */
namespace EFEntities
{
    using System;
    using System.Data.Entity.Migrations;
    
    public partial class AddBlogUrl : DbMigration
    {
        public override void Up()
        {
            AddColumn("dbo.Blogs", "Url", c => c.String());
        }
        
        public override void Down()
        {
            // Dropping the column discards every Url value already stored.
            DropColumn("dbo.Blogs", "Url");
        }
    }
}
