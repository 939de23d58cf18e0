/*
 * Writes and reads the lending logbook: each operation on a copy (exemplar) becomes an est_Log row
 * in the BU_Log set of a ModelDBInventory context. The WriteLogMessage overloads differ in where
 * they take the copy's previous condition from: the BU_Indi row, the passed object, or the entity
 * itself. Each opens its own context and saves immediately. GetLogbuchDerPerson reads a person's
 * entries newest first, enriches them with title data from BU_Besta, and reports progress through
 * PushStatusBar. That callback must be assigned before the read is called.
 */
using Entities;
using InterfacesService;
using InventoryBibliothek;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;
using EFEntities;

namespace EFDBConnection.GetData
{
    public class LoggingServiceEF : ILogbuchService
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// The progress callback receives (total entries, current position). GetLogbuchDerPerson
        /// invokes it without a null check, so an unset callback throws NullReferenceException
        /// there.
        /// </summary>
        private System.Action<int, int> pushStatusBar;

        public LoggingServiceEF()
        {
        }

        public Action<int, int> PushStatusBar
        {
            get { return pushStatusBar; }
            set { pushStatusBar = value; }
        }

        public bool WriteLogMessage(VorgangBuchenObj item)
        {
            using (var context = new ModelDBInventory())
            {
                WriteLogMessageVOB(item, context);
            }

            return true;
        }

        public bool WriteLogMessage(Exemplar exemplar)
        {
            using (var context = new ModelDBInventory())
                WriteLogMessageExemplarAdmin(exemplar, context);

            return true;
        }

        public bool WriteLogMessage(Exemplar exemplar, EFEntities.VorgangVergabe vorgang)
        {
            // A null exemplar writes nothing but still returns true. Both condition fields receive
            // exemplar.Zustand, so this entry records no condition change.
            if (exemplar != null)
                using (var context = new ModelDBInventory())
                {
                    var log = new EFEntities.est_Log
                    {
                        datum = DateTime.Now,
                        exemplarid = exemplar.IdExemplar,
                        lernmittelid = exemplar.IdLernmittel,
                        personart = exemplar.personArt,
                        personid = exemplar.IdLeihnehmer,
                        vorgang = vorgang,
                        zustandalt = exemplar.Zustand,
                        zustandjetzt = exemplar.Zustand,
                        vorname = exemplar.personnamev,
                        nachname = exemplar.personname
                    };

                    context.BU_Log.Add(log);
                    context.SaveChanges();
                }
            return true;
        }

        private void WriteLogMessageExemplarAdmin(Exemplar exemplar, ModelDBInventory context)
        {
            // The previous condition comes from the stored copy row. If no BU_Indi row has this
            // id, nothing is logged, and the public overload still returns true.
            var indi = context.BU_Indi.Where(s => s.id == exemplar.IdExemplar).FirstOrDefault();
            if (indi != null)
            {
                var log = new EFEntities.est_Log
                {
                    datum = DateTime.Now,
                    exemplarid = exemplar.IdExemplar,
                    lernmittelid = indi.buchid,
                    personart = exemplar.personArt,
                    personid = exemplar.IdLeihnehmer,
                    vorgang = EFEntities.VorgangVergabe.Gesamtbestand_geaendert,
                    zustandalt = indi.zustand,
                    zustandjetzt = exemplar.Zustand,
                    vorname = exemplar.personnamev,
                    nachname = exemplar.personname
                };

                context.BU_Log.Add(log);
                context.SaveChanges();
            }

        }
        private void WriteLogMessageVOB(VorgangBuchenObj vbo, ModelDBInventory context)
        {
            // Unlike the admin variant, a missing copy row does not stop the write; the old
            // condition falls back to Zustand_OHNE below.
            var indi = context.BU_Indi.Where(s => s.id == vbo.IdExemplar).FirstOrDefault();

            var log = new EFEntities.est_Log
            {
                datum = DateTime.Now,
                exemplarid = vbo.IdExemplar,
                lernmittelid = vbo.IdLernmittel,
                personart = vbo.personArt,
                personid = vbo.IdLeihnehmer,
                vorgang = Mapping.MapVorgang(vbo.Vorgang),
            };
            if (indi != null)
            {
                log.zustandalt = indi.zustand;
            }
            else
            {
                log.zustandalt = enumLernmittelZustand.Zustand_OHNE;
            }

            log.zustandjetzt = vbo.Zustand;
            log.vorname = vbo.personnamev;
            log.nachname = vbo.personname;

            context.BU_Log.Add(log);
            context.SaveChanges();
        }

        public bool WriteLogMessage(EFEntities.est_exemplar exemplar, EFEntities.VorgangVergabe vorgang, InventoryBibliothek.enumLernmittelZustand zustandjetzt)
        {
            try
            {
                using (var context = new ModelDBInventory())
                {
                    // This local named log hides the static logger only inside the using block.
                    // The catch below therefore logs through the class logger.
                    var log = new EFEntities.est_Log
                    {
                        datum = DateTime.Now,
                        exemplarid = exemplar.id,
                        lernmittelid = exemplar.buchid,
                        personart = exemplar.personart,
                        personid = exemplar.personid == null ? null : exemplar.personid.ToString(),
                        vorgang = vorgang,
                        zustandalt = exemplar.zustand,
                        zustandjetzt = zustandjetzt,
                        vorname = exemplar.personnamev,
                        nachname = exemplar.personname
                    };

                    context.BU_Log.Add(log);
                    context.SaveChanges();

                    return true;
                }
            }
            catch (System.Exception ex)
            {
                // Any failure, including a failed SaveChanges, is logged and reported as false,
                // unlike the other overloads, which let exceptions propagate.
                log.Error(ex);
                return false;
            }
        }

        public List<LogbuchEintrag> GetLogbuchDerPerson(Person person)
        {
            int counter = 1;
            var lstG = new List<LogbuchEintrag>();

            using (var context = new ModelDBInventory())
            {
                // Matches the person type as an int together with the person id, newest entries
                // first, and loads the whole list before the loop so that Count is available for
                // progress.
                var lstLog = context.BU_Log.Where(s => (int)s.personart == (int)person.personArt && s.personid == person.Id).OrderByDescending(s => s.datum).ToList();
                foreach (var item in lstLog)
                {

                    var eintrag = Mapping.MapLog(item);

                    // Entries written without a name take the name of the requested person.
                    if (string.IsNullOrEmpty(item.nachname))
                    {
                        eintrag.nachname = person.Name;
                        eintrag.vorname = person.Vorname;
                    }
                    else
                    {
                        eintrag.nachname = item.nachname;
                        eintrag.vorname = item.vorname;
                    }

                    // The counter starts at 1, so the last call reports (Count, Count).
                    PushStatusBar(lstLog.Count, counter);
                    counter++;

                    //Sonst konnte ich die Exemplare nicht löschen ohne vorher das leihzuruecknehmen
                    if (string.IsNullOrEmpty(item.lernmittelid))
                    {
                        var exi = context.BU_Indi.Where(s => s.id == item.exemplarid).FirstOrDefault();
                        // Finds the book id through the copy row when the entry has none; a
                        // missing copy leaves it null. The value is assigned to the tracked entity
                        // but only used for the lookup below, since this method never calls
                        // SaveChanges.
                        item.lernmittelid = exi?.buchid;
                    }

                    // Title, ISBN and authors come from the first BU_Besta row with the same book
                    // id. With no match, the entry is kept and marked with a deleted-item title
                    // instead.
                    var bestand = context.BU_Besta.Where(s => s.buchid == item.lernmittelid).FirstOrDefault();
                    if (bestand != null)
                    {
                        eintrag.LernmittelId = bestand?.buchid;
                        eintrag.ExemplarID = item.exemplarid;
                        eintrag.Titel = bestand?.buchtitel1;
                        eintrag.ISBN = bestand?.isbnnr;
                        eintrag.Autoren = bestand?.autoren;
                    }
                    else
                    {
                        eintrag.Titel = "Lernmittel wurde gelöscht";
                    }

                    lstG.Add(eintrag);
                }
            }
            return lstG;
        }
    }
}
