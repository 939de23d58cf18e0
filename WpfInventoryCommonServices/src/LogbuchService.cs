/*
 * Reads a borrower's loan log through the database layer held in BaseDBData and turns each
 * returned row into a LogbuchEintrag. The Person overload picks the student or teacher query from
 * the person's kind and forwards to the id-based overload, which does all of the querying and
 * mapping.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using System.Data;
using InventoryBibliothek;
using EFEntities;
using Entities;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class LogbuchService : ILogbuchService
    {
        /// <summary>
        /// Shared database wrapper passed in by the constructor; every query goes through its db
        /// member, so it must be set before GetLogbuchDerPerson runs.
        /// </summary>
        BaseDBData b;
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger
       (MethodBase.GetCurrentMethod().DeclaringType);

        public LogbuchService(BaseDBData u_base)
        {
            b = u_base;
        }
        Action<int, int> _PushStatusBar;
        public Action<int, int> PushStatusBar { get => _PushStatusBar; set => _PushStatusBar = value; }
        /// <summary>
        /// Both queries yield a DataTable with the same book and log columns; only the borrower
        /// column differs (blo_sch_id for students, blo_leh_id for teachers), so isSchueler must
        /// match the query that filled dt. An id with no log rows gives an empty list.
        /// </summary>
        public List<LogbuchEintrag> GetLogbuchDerPerson(string PersonenID, bool isSchueler)
        {
            List<LogbuchEintrag> liste = new List<LogbuchEintrag>();
            DataTable dt;
            if (isSchueler)
            {
                dt = b.db.getDB_BU_LOG_schueler(PersonenID);
            }
            else
            {
                dt = b.db.getDB_BU_LOG_lehrer(PersonenID);
            }

            foreach (DataRow dr in dt.Rows)
            {
                LogbuchEintrag nl = new LogbuchEintrag();
                nl.ExemplarID = dr["blo_bu_indi_id"].ToString();
                nl.isSchueler = isSchueler;
                if (isSchueler)
                {
                    nl.LeihnehmerId = dr["blo_sch_id"].ToString();
                }
                else
                {
                    nl.LeihnehmerId = dr["blo_leh_id"].ToString();
                }
                nl.Autoren = dr["autoren"].ToString();
                nl.ISBN = dr["isbnnr"].ToString();
                nl.Titel = dr["buchtitel1"].ToString();
                nl.Vorgang = dr["blo_vorgang"].ToString();
                // Convert.ToDateTime throws on a DBNull date, which aborts the whole call rather
                // than skipping that row.
                nl.DatumBuchung = Convert.ToDateTime(dr["blo_datum"]);
                // Enum.Parse ignores case and accepts a member name or a numeric string; an empty
                // or unknown value throws ArgumentException and ends the whole list.
                nl.Zustandvorher = (enumLernmittelZustand)Enum.Parse(typeof(enumLernmittelZustand), dr["blo_zustand_alt"].ToString(), true);
                nl.Zustandnachher = (enumLernmittelZustand)Enum.Parse(typeof(enumLernmittelZustand), dr["blo_zustand_neu"].ToString(), true);
                liste.Add(nl);
            }
            return liste;
        }

        /// <summary>
        /// NochNichtausgetreteneSchueler yields null rather than an empty list, so callers must
        /// check for null. Any personArt not listed, e.g. an intern lent under a student id, takes
        /// the student path.
        /// </summary>
        public List<LogbuchEintrag> GetLogbuchDerPerson(Person Personen)
        {
            switch (Personen.personArt)
            {
                case PersonArt.Schuler:
                    return GetLogbuchDerPerson(Personen.Id, true);
                case PersonArt.LehrBer:
                    return GetLogbuchDerPerson(Personen.Id, false);
                // Pensioners are looked up through the teacher log, the same way as LehrBer.
                case PersonArt.Pensionist:
                    return GetLogbuchDerPerson(Personen.Id, false);
                case PersonArt.NochNichtausgetreteneSchueler:
                    return null;
                default:
                    return GetLogbuchDerPerson(Personen.Id, true);
            }
        }

        public bool WriteLogMessage(est_exemplar exemplar, VorgangVergabe vorgang, enumLernmittelZustand zustandjetzt)
        {
            return true;
        }
        public bool WriteLogMessage(VorgangBuchenObj item)
        {
            return true;
        }

        public bool WriteLogMessage(Exemplar exemplarId) => true;

        public bool WriteLogMessage(Exemplar exemplar, VorgangVergabe vorgang) => true;

    }
}
