/*
 * EF6 context over SVP tables for students, teachers, school years, classes, subjects, class
 * membership and value lists, opened with the static connection string. Unlike the migrating
 * contexts, its constructor registers no initializer.
 */
namespace EFDBConnection
{
    using EFEntities;
    using System.Data.Entity;

    public class ModelDBSVP : DbContext
    {
        /// <summary>
        /// Read once in the base constructor call, so it must be assigned before any instance is
        /// created.
        /// </summary>
        public static string myConnection { get; set; }
        public ModelDBSVP()
            : base (myConnection)
        {
        }

        // TelekomDaten
        public DbSet<SVPTelekommunikation> DbTelekommunikation { get; set; }
        public DbSet<SVPSchueler> DbSchueler { get; set; }
        public DbSet<SVPLehrer> DbLehrer { get; set; }
        public DbSet<SVPschuljahre> DbSchuljahre { get; set; }
        public DbSet<SVPklassen> DbKlassen { get; set; }
        public DbSet<SVPunterrichtsfach> Dbunterrichtsfach { get; set; }
        public DbSet<SVPschueler_in_klassen> Dbschueler_in_klassen { get; set; }
        public DbSet<SVPwerteliste> DBwerteliste { get; set; }
        
        
        //SVN-SD
        public DbSet<SVPsvnsdwerteliste> DBsvn_sd_werteliste{ get; set; }
    }
}
