/*
 * Applies a fixed sequence of named one-time database updates and records each in the BU_Update
 * table so it is not run again. CheckUpdates calls ExecuteUpdates, which, for each update name
 * without a matching bezeichnung row, runs the matching update object and passes its outcome to
 * UpdateFinished. UpdateFinished writes the record in its own context, taking the description from
 * the shared _beschreibung field set just before each call.
 */
using System.Linq;

namespace EFDBConnection.GetData
{
    public class UpdateServiceEF : InterfacesService.IUpdateService
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Carries the description of the update just run to UpdateFinished; it is overwritten
        /// before every UpdateFinished call, so the stored value belongs to the current update.
        /// </summary>
        private string _beschreibung;
        /// <summary>
        /// Used only to call BestandsdatenSicherung before the _250112UpdateRelationBestaIndi
        /// update.
        /// </summary>
        private readonly InterfacesService.IImportService importService;
        public UpdateServiceEF(InterfacesService.IImportService iis)
        {
            importService = iis;
        }
        /// <summary>
        /// Updates run in the order written, and each is skipped once any row carries its name,
        /// whatever that row's ausgeführt value. A row is written on failure as well as success, so
        /// a failed update is recorded and not attempted again on later runs.
        /// </summary>
        private void ExecuteUpdates()
        {
            try
            {
                using (ModelDBInventory db = new ModelDBInventory())
                {
                    // For example, with a row named "_220514UpdateUserRights" present, Count is 1
                    // and this block is skipped.
                    if (db.BU_Update.Where(s => s.bezeichnung == "_220514UpdateUserRights").ToList().Count == 0)
                    {
                        var update = new UpdateDB._220514UpdateUserRights();
                        if (update.ExecUpdates())
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_220514UpdateUserRights", true);
                        }
                        else
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_220514UpdateUserRights", false);
                        }
                    }
                    if (db.BU_Update.Where(s => s.bezeichnung == "_221208UpdateUserRights").ToList().Count == 0)
                    {
                        var update = new UpdateDB._221208UpdateUserRights();
                        if (update.ExecUpdates())
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_221208UpdateUserRights", true);
                        }
                        else
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_221208UpdateUserRights", false);
                        }
                    }
                    if (db.BU_Update.Where(s => s.bezeichnung == "_230321UpdateTblFachFehler").ToList().Count == 0)
                    {
                        var update = new UpdateDB._230321UpdateTblFachFehler();
                        if (update.ExecUpdates())
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_230321UpdateTblFachFehler", true);
                        }
                        else
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_230321UpdateTblFachFehler", false);
                        }
                    }
                    if (db.BU_Update.Where(s => s.bezeichnung == "_230630UpdateUserRights").ToList().Count == 0)
                    {
                        var update = new UpdateDB._230630UpdateUserRights();
                        if (update.ExecUpdates())
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_230630UpdateUserRights", true);
                        }
                        else
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_230630UpdateUserRights", false);
                        }
                    }
                    if (db.BU_Update.Where(s => s.bezeichnung == "_241009UpdateUserRights").ToList().Count == 0)
                    {
                        var update = new UpdateDB._241009UpdateUserRights();
                        if (update.ExecUpdates())
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_241009UpdateUserRights", true);
                        }
                        else
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_241009UpdateUserRights", false);
                        }
                    }
                    if (db.BU_Update.Where(s => s.bezeichnung == "_250112UpdateRelationBestaIndi").ToList().Count == 0)
                    {
                        var update = new UpdateDB._250112UpdateRelationBestaIndi();
                        // Runs before the update itself. If it throws, the catch below ends the
                        // whole pass and no row is written for this update.
                        importService.BestandsdatenSicherung(null, null);
                        if (update.ExecUpdates())
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_250112UpdateRelationBestaIndi", true);
                        }
                        else
                        {
                            _beschreibung = update._beschreibung;
                            UpdateFinished("_250112UpdateRelationBestaIndi", false);
                        }
                    }
                }
            }
            catch (System.Exception e)
            {
                // An exception from any query, update or UpdateFinished call stops all later
                // updates in this pass. It is only logged, so names still without a row are
                // checked again on the next call.
                log.Error(e);
            }
        }
        /// <summary>
        /// Records one result with the current local time, and ohneFehler goes to ausgeführt.
        /// SaveChanges runs at once in a separate context, so the row persists even if a later
        /// update throws.
        /// </summary>
        private void UpdateFinished(string updateName, bool ohneFehler)
        {
            using (ModelDBInventory db = new ModelDBInventory())
            {
                EFEntities.est_Update update = new EFEntities.est_Update();
                update.ausgefuehrtam = System.DateTime.Now;
                update.ausgeführt = ohneFehler;
                update.beschreibung = _beschreibung;
                update.bezeichnung = updateName;
                db.BU_Update.Add(update);
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Returns true whether updates succeeded, failed or threw, because ExecuteUpdates catches
        /// exceptions. The result therefore says nothing about the outcome.
        /// </summary>
        public bool CheckUpdates()
        {
            ExecuteUpdates();
            return true;
        }
    }
}
