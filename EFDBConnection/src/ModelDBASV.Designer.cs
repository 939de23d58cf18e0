namespace EFDBConnection
{
    using EFEntities;
    using System.Data.Entity;
    using System.Data.Entity.Infrastructure;

    public class ModelDBASV : DbContext
    {
        public ModelDBASV()
            : base (myConnection)
        {
        }

        public static string myConnection { get; set; }

        public DbSet<ASVwl_religion> DbWl_religion { get; set; }
        public DbSet<ASVwl_unterrichtsfach> DbWl_unterrichtsfach { get; set; }
        public DbSet<ASVschule_stamm> Dbschule_stamm { get; set; }
        public DbSet<ASVschule_schuljahr> Dbschule_schuljahr { get; set; }
        public DbSet<ASVwl_schulart_unterrichtsfach> Dbschulart_unterrichtsfach { get; set; }

        public DbSet<ASVschuelerfach> Dbschuelerfach { get; set; }

        public DbSet<ASVLehrer> DbLehrer { get; set; }
        public DbSet<ASVlehrer_schuljahr_schule> Dblehrer_schuljahr_schule { get; set; }
        public DbSet<ASVlehrer_schuljahr> Dblehrer_schuljahr { get; set; }
        public DbSet<ASVlehrer_kommunikation> Dblehrer_kommunikation { get; set; }
        public DbSet<ASVanschrift> DbAnschrift { get; set; }
        public DbSet<ASVkomunikation> DbKommunikation { get; set; }
        public DbSet<ASVperson_komunikation> DbKommunikationPerson { get; set; }

        public DbSet<ASVschuljahre> DbSchuljahre { get; set; }
        public DbSet<ASVklassen> DbKlassen { get; set; }
        public DbSet<ASVklassengruppe> DbKlassenGruppe { get; set; }

        public DbSet<ASVschueler_schuljahr> Dbschueler_schuljahr { get; set; }
        public DbSet<ASVSchueler> DbSchueler { get; set; }
        public DbSet<ASVperson> DbPerson { get; set; }
        public DbSet<ASVschueler_anschrift> Dbschueler_anschrift { get; set; }
        public DbSet<ASVschueler_kommunikation> Dbschueler_kommunikation { get; set; }

        public DbSet<ASVklassenleitung> Dbklassenleitung { get; set; }

        public DbSet<ASVwl_wert> Dbwl_wert { get; set; }

        public DbSet<ASVfremdsprache> Dbfremdsprache { get; set; }

        public DbSet<ASVwl_schulverzeichnis_zentral> DbWlSchulverzeichnis_zentral { get; set; }

        public DbSet<ASVschueler_freitext> DbSchueler_Freitext { get; set; }

        public DbSet<ASVfreitext_bezeichnung> DbFreitext_Bezeichnung { get; set; }
        public DbSet<ASVbetrieb_beruf_person> DbBetrieb_beruf_person { get; set; }
        public DbSet<ASVbetrieb> DbBetrieb { get; set; }

        public DbSet<ASVausbildung> Dbausbildung { get; set; }
    }
}
