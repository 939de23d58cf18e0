/*
 * Backs up the inventory database table by table into XML files that are also stored as blobs, and
 * restores such backups by reading XML files into DataSets and writing their rows back as
 * entities. A backup reads each table with raw SQL, writes it into pathSourceDirectory and stores
 * the file bytes under one shared version number. A restore runs in two stages that share the
 * DataSet fields. A read stage fills the fields from XML, then a map stage empties the inventory
 * tables and inserts entities, so the read stage must run first. Lookup tables are inserted before
 * the rows that refer to them, and progress goes through the two callbacks given to the
 * constructor.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.Entity;
using System.Linq;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using log4net;
using EFEntities;
using System.IO;
using System.Data.SqlClient;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Holds one backup directory and the DataSets loaded from it. The read stages replace most
    /// DataSet fields on each call, but the fields created with initializers below are never
    /// replaced, so every later ReadXml call loads into the same objects.
    /// </summary>
    public class ImportServiceMapping
    {
        /// <summary>
        /// Logger named after the declaring type. Almost every catch in the class reports through
        /// it, so most failures end up only in the log and never reach the caller.
        /// </summary>
        public static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType);

        // Datasets for restore and import
        private DataSet m_dsBU_INDI;
        /// <summary>
        /// Lernmittel rows. Together with m_dsBU_INDI (exemplars) it must hold a table before a
        /// restore starts mapping, and its row count is part of the progress maximum.
        /// </summary>
        private DataSet m_dsBU_BESTA;
        private DataSet m_dsBU_PAKET;
        private DataSet m_dsBU_Praktikanten;
        private DataSet m_dsBU_PAKET_BESTA;
        private DataSet m_dsBU_Log;
        private DataSet m_dsBU_MAHNWESEN;
        /// <summary>
        /// Filled only by the ASV read stage; the other restore path leaves it null, which is why
        /// ImportInsertToBU_Update checks for null first.
        /// </summary>
        private DataSet m_dsBU_Update;
        private DataSet m_dsBU_ORTE;
        private DataSet m_dsBU_ORTE_ART;
        private DataSet m_dsBU_GRUPPE;
        private DataSet m_bu_lizenz;
        /// <summary>
        /// Rows linking group ids to person ids; they are consumed while each group is inserted,
        /// matched by the group's id column.
        /// </summary>
        DataSet dsBU_GRUPPE_Person;
        /// <summary>
        /// File copies of the lookup tables. The ASV map stage translates ids stored in lernmittel,
        /// group and paket rows into bezeichnung text through these, then finds the saved entity by
        /// that text.
        /// </summary>
        private DataSet m_dsFach;
        private DataSet m_dsJahrgang;
        private DataSet m_dsSchulart;
        private DataSet m_dsProfil;
        /// <summary>
        /// Created once here rather than in a read stage, so every ReadXml call for these fields
        /// loads into the same DataSet objects for the whole life of the instance.
        /// </summary>
        private DataSet m_dsKlassen = new DataSet();
        private DataSet m_dsSchuelerinKlassen = new DataSet();
        /// <summary>
        /// Id translation tables with id_inv and id_asv columns, used by GetLehIdASV and
        /// GetSchIdASV. They are filled only when the host is asv during DoRuecksicherung1Read;
        /// otherwise they stay empty and both methods return ids unchanged.
        /// </summary>
        private DataSet m_dsbu_leh_map = new DataSet();
        private DataSet m_dsbu_sch_map = new DataSet();
        private DataSet m_dsbu_schueler = new DataSet();
        private DataSet m_dsbu_lehrer = new DataSet();
        /// <summary>
        /// Directory for all XML files, both those written by the backup and those read by the
        /// restore; every path is joined to it with a backslash.
        /// </summary>
        private String pathSourceDirectory = "";

        /// <summary>
        /// Date used when an exemplar or praktikant date is missing or cannot be parsed, and as the
        /// starting value before parsing.
        /// </summary>
        private DateTime localDBMinVal = new DateTime(1900, 1, 1);


        /// <summary>
        /// sets the eventhandler for the progressbar in the current working import window
        /// </summary>
        public EventHandler<double> evemsgToolstripProgressBar;

        /// <summary>
        /// the Progressbar which visualize the import status
        /// </summary>
        private Action setProgressBarValue;
        /// <summary>
        /// Sets the progress maximum. Several steps call it again with their own row counts, so the
        /// maximum shown changes several times during one restore.
        /// </summary>
        private Action<double> setProgressBarMaxValue;

        // Constructor
        public ImportServiceMapping(string pathSourceDirectory, System.Action setProgressBarValue, System.Action<double> setProgressBarMaxValue)
        {
            // The constructor only stores its arguments; no file or database is touched until one
            // of the Start methods runs.
            this.pathSourceDirectory = pathSourceDirectory;
            this.setProgressBarValue = setProgressBarValue;
            this.setProgressBarMaxValue = setProgressBarMaxValue;
        }

        /// <summary>
        /// creates a saved secury import of the database
        /// </summary>
        /// <returns></returns>
        internal bool StartImportSicherung()
        {
            // The outer try turns a failure outside the school-administration part into a false
            // result. Errors inside ReadDTfromDB and PushFileToDB are logged there and never reach
            // it, so a table whose query fails still ends with true and an empty file.
            try
            {
                int? version = 0;
                DataTable dt;

                using (var context = new ModelDBInventory())
                {
                   // Every file stored by this call gets the same version, one above the highest
                   // stored so far. Example: stored versions 1 to 3 give 4 for all files of this
                   // run; with no stored rows Max yields null, the fallback is 0 and the version
                   // becomes 1.
                   int hv = context.BU_Datensicherung.Select(x => x.version).Max() ?? 0;
                    version = hv;
                }

                version = version + 1;

                // Each table goes through the same steps: query into a DataTable, name it, write
                // it to name.xml and store the file bytes. The name is set first because
                // DataTable.WriteXml throws when TableName is empty. The file names match those
                // DoRuecksicherung1ReadASV reads back.
                dt = ReadDTfromDB("Select * From dbo.est_lernmittel order by buchid");
                dt.TableName = "est_lernmittel";
                dt.WriteXml(pathSourceDirectory + @"\" + "est_lernmittel.xml");
                PushFileToDB(pathSourceDirectory + @"\" + "est_lernmittel.xml", version);

                dt = ReadDTfromDB("SELECT * FROM dbo.\"est_Paketest_lernmittel\"");
                dt.TableName = "est_Paketest_lernmittel";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_exemplar order by id");
                dt.TableName = "est_exemplar";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_fach order by bezeichnung");
                dt.TableName = "est_fach";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_gruppe  order by bezeichnung");
                dt.TableName = "est_gruppe";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_gruppe_personen");
                dt.TableName = "est_gruppe_personen";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_praktikant  order by id");
                dt.TableName = "est_praktikant";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_paket   order by bezeichnung");
                dt.TableName = "est_paket";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_jahrgang   order by bezeichnung");
                dt.TableName = "est_jahrgang";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_mahnwesen   order by personid");
                dt.TableName = "est_mahnwesen";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_log  order by personid");
                dt.TableName = "est_log";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_mobil");
                dt.TableName = "est_mobil";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_orte   order by bezeichnung");
                dt.TableName = "est_orte";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_orte_art");
                dt.TableName = "est_orte_art";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_profil");
                dt.TableName = "est_profil";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_schulart");
                dt.TableName = "est_schulart";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_user_role");
                dt.TableName = "est_user_role";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_users");
                dt.TableName = "est_users";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                dt = ReadDTfromDB("Select * From dbo.est_lizenzen");
                dt.TableName = "est_lizenzen";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                // est_Update.xml is read back only by the ASV read stage, into m_dsBU_Update.
                dt = ReadDTfromDB("Select * From dbo.est_Update");
                dt.TableName = "est_Update";
                dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                // School-administration tables come from a separate database chosen by the
                // configured host program. A failure here is logged, and the method still logs
                // success and returns true.
                try
                {
                    // For sp2 the tables keep their own names. ImportInsertToSchuelerKlassenInv4
                    // and ImportInsertToLehrerInv4 read these sa_ files back during an ASV
                    // restore.
                    if (ConfigurationDatabase.GetSVPrg() == HostProgramm.sp2)
                    {
                        dt = ReadDTfromDBSV("Select * From dbo.sa_klassen  order by bezeichnung");
                        dt.TableName = "sa_klassen";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSV("Select * From dbo.sa_lehrer");
                        dt.TableName = "sa_lehrer";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSV("Select * From dbo.sa_schueler");
                        dt.TableName = "sa_schueler";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSV("Select * From dbo.sa_schueler_klassen");
                        dt.TableName = "sa_schueler_klassen";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSV("Select * From dbo.sa_werteliste");
                        dt.TableName = "sa_werteliste";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);
                    }

                    // For asv the views are written under sa_ file names, so the restore reads
                    // sa_schueler.xml, sa_lehrer.xml and sa_klassen.xml whichever host produced
                    // them; the class group and school year files exist only in this branch.
                    if (ConfigurationDatabase.GetSVPrg() == HostProgramm.asv)
                    {
                        dt = ReadDTfromDBSVASV("Select * From asv.svp_schueler_stamm");
                        dt.TableName = "sa_schueler";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSVASV("Select * From asv.svp_lehrer_stamm");
                        dt.TableName = "sa_lehrer";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSVASV("Select * From asv.svp_klasse");
                        dt.TableName = "sa_klassen";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSVASV("Select * From asv.svp_klassengruppe");
                        dt.TableName = "sa_klassengruppe";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);

                        dt = ReadDTfromDBSVASV("Select * From asv.svp_schueler_schuljahr");
                        dt.TableName = "sa_schueler_schuljahr";
                        dt.WriteXml(pathSourceDirectory + @"\" + dt.TableName + ".xml");
                        PushFileToDB(pathSourceDirectory + @"\" + dt.TableName + ".xml", version);
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                log.Debug("Sicherung erzeugt!");
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Saves a table or lsit from the Inv DB as XML File
        /// </summary>
        /// <param name="filepath">place to save the file</param>
        /// <param name="version">actual version of the Inv DB</param>
        private void PushFileToDB(string filepath, int? version)
        {
            // Reads the file just written back as bytes and inserts one backup row in a fresh
            // context. A failure is logged and swallowed, so one unreadable or unsaved file does
            // not stop the rest of the backup.
            try
            {
                using (var context = new ModelDBInventory())
                {
                    byte[] data = File.ReadAllBytes(filepath);
                    context.BU_Datensicherung.Add(new est_Datensicherung() { savedfile = data, filename = Path.GetFileName(filepath), savetime = DateTime.Now, version = version });
                    context.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// creats a DataTable from a database query
        /// </summary>
        /// <param name="query"> database</param>
        /// <returns></returns>
        internal DataTable ReadDTfromDB(String query)
        {
            // Runs the SQL text as given on the inventory context's connection and loads the whole
            // result into a DataTable. On a failure the error is logged and the empty or partly
            // filled table is returned, so callers cannot tell a failed query from an empty table.
            using (var context = new ModelDBInventory())
            {
                DataTable dt = new DataTable();

                DbConnection connection = context.Database.Connection;
                System.Data.ConnectionState oldstate = connection.State;
                try
                {
                    // The connection is opened only when it is not open already, since opening a
                    // DbConnection that is already open throws.
                    if (oldstate != ConnectionState.Open)
                    {
                        connection.Open();
                    }
                    using (DbCommand cmd = connection.CreateCommand())
                    {
                        cmd.CommandText = query;
                        cmd.CommandType = CommandType.Text;

                        using (DbDataReader reader = cmd.ExecuteReader())
                        {
                            dt.Load(reader);
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                finally
                {
                    if (oldstate != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                return dt;
            }
        }

        /// <summary>
        /// creats a DataTable from a database query
        /// </summary>
        /// <param name="query"> database</param>
        /// <returns></returns>
        internal DataTable ReadDTfromDBSV(String query)
        {
            // Same steps as ReadDTfromDB, run against the ModelDBStandalone context; the backup
            // uses it for the sp2 tables.
            using (var context = new ModelDBStandalone())
            {
                DataTable dt = new DataTable();

                DbConnection connection = context.Database.Connection;
                System.Data.ConnectionState oldstate = connection.State;
                try
                {
                    if (oldstate != ConnectionState.Open)
                    {
                        connection.Open();
                    }
                    using (DbCommand cmd = connection.CreateCommand())
                    {
                        cmd.CommandText = query;
                        cmd.CommandType = CommandType.Text;

                        using (DbDataReader reader = cmd.ExecuteReader())
                        {
                            dt.Load(reader);
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                finally
                {
                    if (oldstate != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                return dt;
            }
        }

        /// <summary>
        /// creats a DataTable from a database query
        /// </summary>
        /// <param name="query"> database</param>
        /// <returns></returns>
        internal DataTable ReadDTfromDBSVASV(String query)
        {
            // Same steps again on the ModelDBASV context; the backup uses it for the asv views.
            using (var context = new ModelDBASV())
            {
                DataTable dt = new DataTable();

                DbConnection connection = context.Database.Connection;
                System.Data.ConnectionState oldstate = connection.State;
                try
                {
                    if (oldstate != ConnectionState.Open)
                    {
                        connection.Open();
                    }
                    using (DbCommand cmd = connection.CreateCommand())
                    {
                        cmd.CommandText = query;
                        cmd.CommandType = CommandType.Text;

                        using (DbDataReader reader = cmd.ExecuteReader())
                        {
                            dt.Load(reader);
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                finally
                {
                    if (oldstate != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                return dt;
            }
        }

        /// <summary>
        /// loads from a created reserve file
        /// </summary>
        /// <returns></returns>
        public bool StartImportRuecksicherungASV()
        {
            // Restores from the est_ files of a backup: it reads every file, checks that exemplar
            // and lernmittel data are present, then maps. Returns false when the read stage fails,
            // when either DataSet has no table, or when mapping fails.
            if (DoRuecksicherung1ReadASV())
            {
                // This check runs before ImportDeleteDB, so a backup without exemplar or
                // lernmittel tables leaves the database untouched.
                if (m_dsBU_INDI.Tables.Count > 0 && m_dsBU_BESTA.Tables.Count > 0)
                {
                    // next progress..
                    int progressMaxValue = m_dsBU_INDI.Tables[0].Rows.Count + m_dsBU_BESTA.Tables[0].Rows.Count + 90;

                    // Example: 500 exemplars and 120 lernmittel give a maximum of 710.
                    // DoRuecksicherung2MapASV replaces it with 7 as its first step.
                    setProgressBarMaxValue(progressMaxValue);

                    if (DoRuecksicherung2MapASV())
                    {
                        return true;
                    }
                }
                else
                {
                    log.Info("Datenrücksicherung enthält keine Bestandsdaten. Import abgebrochen!!!!!!!");
                }
            }

            return false;
        }

        /// <summary>
        /// loads from a created reserve file
        /// </summary>
        /// <returns></returns>
        public bool StartImportRuecksicherung()
        {
            // A small maximum for the per-file ticks of the read stage; it is replaced once the
            // row counts are known.
            setProgressBarMaxValue(20);
            if (DoRuecksicherung1Read())
            {
                if (m_dsBU_INDI.Tables.Count > 0 && m_dsBU_BESTA.Tables.Count > 0)
                {
                    // next progress..
                    int progressMaxValue = m_dsBU_INDI.Tables[0].Rows.Count + m_dsBU_BESTA.Tables[0].Rows.Count + 90;

                    // The maximum matches the map stage. ImportInsertToBu_Besta ticks once per
                    // lernmittel and once per matched exemplar, which leaves 90 for the other
                    // steps.
                    setProgressBarMaxValue(progressMaxValue);

                    // FromXML true makes the sp2 branch rebuild classes from the klassen and
                    // SCHINKLASSEN files instead of deriving one class per student.
                    if (DoRuecksicherung2Map(false, true))
                    {
                        return true;
                    }
                }
                else
                {
                    log.Info("Datenrücksicherung enthält keine Bestandsdaten. Import abgebrochen!!!!!!!");
                }
            }

            return false;
        }

        /// <summary>
        /// reads in all data tables for reserve from XML
        /// </summary>
        /// <returns></returns>
        private bool DoRuecksicherung1Read()
        {
            // Reads the older backup format (Index, Bestand and BU_ files). A file read outside an
            // inner try is required: if it is missing or malformed, the outer catch returns false
            // and keeps the fields read so far. Optional files are wrapped one by one, so their
            // absence only logs an error.
            string path = this.pathSourceDirectory;

            try
            {
                // The map stage turns m_dsBU_INDI rows into exemplars and m_dsBU_BESTA rows into
                // lernmittel.
                m_dsBU_INDI = new DataSet();
                m_dsBU_INDI.ReadXml(path + @"\" + "Index.xml");
                setProgressBarValue();
                m_dsBU_BESTA = new DataSet();
                m_dsBU_BESTA.ReadXml(path + @"\" + "Bestand.xml");
                setProgressBarValue();
                m_dsBU_PAKET = new DataSet();
                m_dsBU_PAKET.ReadXml(path + @"\" + "BU_PAKET.xml");
                setProgressBarValue();

                #region OtherTables
                try
                {
                    // Each optional DataSet is created before its file is read. A missing file
                    // therefore leaves it with no tables, and the later Tables.Count checks skip
                    // it.
                    m_dsBU_Praktikanten = new DataSet();
                    m_dsBU_Praktikanten.ReadXml(path + @"\" + "BU_PRAKTIKANTEN.xml");
                    setProgressBarValue();
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                // BU_PAKET_BESTA, BU_GRUPPE and BU_GRUPPE_PERSON are read outside any inner try,
                // so this format requires them.
                m_dsBU_PAKET_BESTA = new DataSet();
                m_dsBU_PAKET_BESTA.ReadXml(path + @"\" + "BU_PAKET_BESTA.xml");
                setProgressBarValue();
                m_dsBU_GRUPPE = new DataSet();
                m_dsBU_GRUPPE.ReadXml(path + @"\" + "BU_GRUPPE.xml");
                setProgressBarValue();
                dsBU_GRUPPE_Person = new DataSet();
                dsBU_GRUPPE_Person.ReadXml(path + @"\" + "BU_GRUPPE_PERSON.xml");
                setProgressBarValue();
                try
                {
                    m_dsBU_Log = new DataSet();
                    m_dsBU_Log.ReadXml(path + @"\" + "BU_Log.xml");
                    setProgressBarValue();
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                m_dsBU_MAHNWESEN = new DataSet();
                try
                {
                    m_dsBU_MAHNWESEN.ReadXml(path + @"\" + "BU_MAHNWESEN.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                setProgressBarValue();
                m_dsBU_ORTE = new DataSet();
                try
                {
                    m_dsBU_ORTE.ReadXml(path + @"\" + "BU_Orte.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                setProgressBarValue();
                m_dsBU_ORTE_ART = new DataSet();
                try
                {
                    m_dsBU_ORTE_ART.ReadXml(path + @"\" + "BU_Orte_ART.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                try
                {
                    // The id maps are read only when the host is asv; otherwise they stay empty
                    // and GetSchIdASV and GetLehIdASV return ids unchanged.
                    if (ConfigurationDatabase.GetSVPrg() == HostProgramm.asv)
                    {
                        m_dsbu_sch_map.ReadXml(path + @"\" + "BU_sch_id_map.xml");
                        m_dsbu_leh_map.ReadXml(path + @"\" + "BU_leh_id_map.xml");
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                setProgressBarValue();

                m_bu_lizenz = new DataSet();
                try
                {
                    m_bu_lizenz.ReadXml(path + @"\" + "BU_Liz.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                setProgressBarValue();

                // For sp2 the teacher, student and class files are read without an inner try, so
                // one missing file fails the whole read stage.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.sp2)
                {
                    m_dsbu_lehrer.ReadXml(path + @"\" + "_ehrer.xml");
                    m_dsbu_schueler.ReadXml(path + @"\" + "schueler.xml");
                    m_dsSchuelerinKlassen.ReadXml(path + @"\" + "SCHINKLASSEN.xml");
                    m_dsKlassen.ReadXml(path + @"\" + "klassen.xml");
                }
                #endregion
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// reads in all data tables for reserve from XML
        /// </summary>
        /// <returns></returns>
        private bool DoRuecksicherung1ReadASV()
        {
            // Reads the est_ files written by StartImportSicherung. Each file has a try of its
            // own, so a missing file is logged and the method still returns true. The caller then
            // goes by the table counts of m_dsBU_INDI and m_dsBU_BESTA.
            string path = this.pathSourceDirectory;

            try
            {
                #region BestandTables
                try
                {
                    // The exemplar, lernmittel and paket files share one try: if an early read
                    // fails, the reads after it are not attempted, and those fields keep whatever
                    // they held before.
                    m_dsBU_INDI = new DataSet();
                    m_dsBU_INDI.ReadXml(path + @"\" + "est_exemplar.xml");
                    m_dsBU_BESTA = new DataSet();
                    m_dsBU_BESTA.ReadXml(path + @"\" + "est_lernmittel.xml");
                    m_dsBU_PAKET = new DataSet();
                    m_dsBU_PAKET.ReadXml(path + @"\" + "est_paket.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                #endregion

                #region OtherTables
                try
                {
                    m_dsBU_Praktikanten = new DataSet();
                    m_dsBU_Praktikanten.ReadXml(path + @"\" + "est_praktikant.xml");
                    setProgressBarValue();
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                try
                {
                    m_dsBU_GRUPPE = new DataSet();
                    m_dsBU_GRUPPE.ReadXml(path + @"\" + "est_gruppe.xml");
                    setProgressBarValue();
                    dsBU_GRUPPE_Person = new DataSet();
                    dsBU_GRUPPE_Person.ReadXml(path + @"\" + "est_gruppe_personen.xml");
                    setProgressBarValue();
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                try
                {
                    m_dsBU_Log = new DataSet();
                    m_dsBU_Log.ReadXml(path + @"\" + "est_log.xml");
                    setProgressBarValue();
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                m_dsBU_MAHNWESEN = new DataSet();
                try
                {
                    m_dsBU_MAHNWESEN.ReadXml(path + @"\" + "est_mahnwesen.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                setProgressBarValue();
                m_dsBU_ORTE = new DataSet();
                try
                {
                    m_dsBU_ORTE.ReadXml(path + @"\" + "est_orte.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                setProgressBarValue();
                m_dsBU_ORTE_ART = new DataSet();
                try
                {
                    m_dsBU_ORTE_ART.ReadXml(path + @"\" + "est_orte_art.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                // The Fach, Jahrgang, Schulart and Profil files are used twice by the map stage:
                // to insert the lookup rows, and to translate the ids found in lernmittel, group
                // and paket rows into names.
                m_dsFach = new DataSet();
                try
                {
                    m_dsFach.ReadXml(path + @"\" + "est_fach.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                m_dsJahrgang = new DataSet();
                try
                {
                    m_dsJahrgang.ReadXml(path + @"\" + "est_jahrgang.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                m_dsSchulart = new DataSet();
                try
                {
                    m_dsSchulart.ReadXml(path + @"\" + "est_schulart.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                m_dsProfil = new DataSet();
                try
                {
                    m_dsProfil.ReadXml(path + @"\" + "est_profil.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                // Rows here link pakete and lernmittel through their index columns, which
                // ImportInsertToBU_PAKETASV resolves.
                m_dsBU_PAKET_BESTA = new DataSet();
                try
                {
                    m_dsBU_PAKET_BESTA.ReadXml(path + @"\" + "est_Paketest_lernmittel.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                setProgressBarValue();

                m_bu_lizenz = new DataSet();
                try
                {
                    m_bu_lizenz.ReadXml(path + @"\" + "est_lizenzen.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                setProgressBarValue();

                m_dsBU_Update = new DataSet();
                try
                {
                    m_dsBU_Update.ReadXml(path + @"\" + "est_Update.xml");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                setProgressBarValue();
                #endregion
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// removes all present entries from inv db
        /// </summary>
        private void ImportDeleteDB()
        {
            // Empties the inventory tables in four batches, each committed by its own SaveChanges.
            // Each table is first loaded into memory for RemoveRange, so the cost grows with table
            // size. Any failure is logged and swallowed: batches already saved stay deleted, and
            // the caller goes on inserting on top of what remains.
            using (var context = new ModelDBInventory())
            {
                try
                {
                    try
                    {
                        context.SaveChanges();
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }


                    #region Loeschen

                    // Mahnwesen entries, which refer to exemplars, are removed in the same save as
                    // exemplars and lernmittel.
                    context.BU_Mahnwesen.RemoveRange(context.BU_Mahnwesen.ToList());
                    context.BU_Besta.RemoveRange(context.BU_Besta.ToList());
                    context.BU_Indi.RemoveRange(context.BU_Indi.ToList());
                    context.SaveChanges();

                    #endregion

                    #region Loeschen

                    // The second batch holds groups with their person links, log entries, and
                    // locations with their kinds.
                    context.BU_Gruppe.RemoveRange(context.BU_Gruppe.ToList());
                    context.BU_Gruppe_Personen.RemoveRange(context.BU_Gruppe_Personen.ToList());
                    context.BU_Log.RemoveRange(context.BU_Log.ToList());
                    context.BU_Orte_Art.RemoveRange(context.BU_Orte_Art.ToList());
                    context.BU_Ort.RemoveRange(context.BU_Ort.ToList());
                    context.SaveChanges();

                    #endregion

                    #region Loeschen

                    context.BU_Praktikant.RemoveRange(context.BU_Praktikant.ToList());
                    context.BU_Paket.RemoveRange(context.BU_Paket.ToList());
                    context.BU_Fach.RemoveRange(context.BU_Fach.ToList());
                    context.SaveChanges();

                    #endregion

                    #region Loeschen

                    // The last batch clears Jahrgang, Mobil, Profil and Schulart, which the
                    // earlier batches may refer to.
                    context.BU_Jahrgang.RemoveRange(context.BU_Jahrgang.ToList());
                    context.BU_Mobil.RemoveRange(context.BU_Mobil.ToList());
                    context.BU_Profil.RemoveRange(context.BU_Profil.ToList());
                    context.BU_Schulart.RemoveRange(context.BU_Schulart.ToList());
                    context.SaveChanges();
                    #endregion
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

            }
        }

        /// <summary>
        /// moves read in data to inv db for ASV
        /// </summary>
        /// <returns></returns>
        private bool DoRuecksicherung2MapASV()
        {
            // Empties the inventory tables and refills them in dependency order. Lookup tables
            // come first, because the lernmittel, group and paket steps find Fach, Jahrgang,
            // Schulart, Profil and Ort rows by name. Lernmittel and exemplars come before
            // Mahnwesen and paket, which look those up. Most steps catch errors per row, so true
            // means the sequence ran, not that every row went in.
            try
            {
                // A small fixed maximum for the step ticks below. ImportInsertToBu_BestaASV and
                // ImportInsertToBU_LogASV set their own maxima while they run.
                setProgressBarMaxValue(7);
                ImportDeleteDB();
                ImportInsertToBU_FachASV();
                ImportInsertToBU_JahrgangASV();
                ImportInsertToBU_SchulartASV();
                ImportInsertToBU_ProfilASV();
                setProgressBarValue();
                ImportInsertToBU_OrteASV();
                setProgressBarValue();
                ImportInsertToBU_PRAKTIKANTENASV();
                setProgressBarValue();
                ImportInsertToBu_BestaASV();
                setProgressBarValue();
                ImportInsertToBU_MahnwesenASV();
                setProgressBarValue();
                ImportInsertToBU_GRUPPEASV();
                setProgressBarValue();
                ImportInsertToBU_PAKETASV();
                setProgressBarValue();
                ImportInsertToBU_LogASV();
                ImportInsertToBU_Update();
                setProgressBarValue();

                // Teacher and student tables are refilled from the sa_ files only when the host is
                // sp2; both methods check the host again themselves.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.sp2)
                {
                    ImportInsertToSchuelerKlassenInv4();
                    ImportInsertToLehrerInv4();
                }
                return true;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return false;
        }

        /// <summary>
        /// moves read in data to inv db
        /// </summary>
        /// <returns></returns>
        private bool DoRuecksicherung2Map(bool MApFromSplanToSVP = false, bool FromXML = false)
        {
            // Restores the older format in dependency order. Locations come before lernmittel,
            // whose ort_id is looked up among saved locations, and lernmittel and exemplars come
            // before Mahnwesen and paket. ImportInsertToBU_Log runs last and replaces the progress
            // maximum with its own scale.
            try
            {
                ImportDeleteDB();
                setProgressBarValue();
                ImportInsertToBU_Orte();
                setProgressBarValue();
                ImportInsertToBU_PRAKTIKANTEN();
                setProgressBarValue();
                ImportInsertToBu_Besta();
                setProgressBarValue();
                ImportInsertToBU_Mahnwesen();
                setProgressBarValue();
                ImportInsertToBU_GRUPPE();
                setProgressBarValue();
                ImportInsertToBU_PAKET();
                ImportInsertToBU_Update();
                setProgressBarValue();

                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.sp2)
                {
                    // With FromXML, classes and class memberships come from the klassen and
                    // SCHINKLASSEN files before students are inserted. Without it,
                    // ImportInsertToSchuelerInv3 builds one membership per student from each row's
                    // klasse column.
                    if (FromXML)
                    {
                        CreateKlasseFromXML();
                        ImportInsertToSchuelerInv3(FromXML);
                        ImportInsertToLehrerInv3();
                    }
                    else
                    {
                        ImportInsertToSchuelerInv3(FromXML);
                        ImportInsertToLehrerInv3();
                    }
                }

                ImportInsertToBU_Log();
                setProgressBarValue();

                return true;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return false;
        }

        /// <summary>
        /// imports the Mahnwesen data
        /// </summary>
        private void ImportInsertToBU_Mahnwesen()
        {
            // Inserts one Mahnwesen entry per row of the older format and saves after each. There
            // is no per-row try: an unknown mw_status makes Enum.Parse throw, which ends the loop
            // and reaches the catch in DoRuecksicherung2Map, so the remaining steps of that
            // restore do not run.
            if (m_dsBU_MAHNWESEN.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drMW in m_dsBU_MAHNWESEN.Tables[0].Rows)
                    {
                        est_Mahnwesen mw = new est_Mahnwesen();
                        mw.bemerkung = drMW["mw_bemerkung"].ToString()?.Trim();

                        DateTime dt;
                        // A date that cannot be parsed leaves DateTime.MinValue, since TryParse
                        // sets its out value even when it fails.
                        DateTime.TryParse(drMW["mw_dat_anlage"].ToString(), out dt);
                        mw.datumAnlage = dt;

                        DateTime dt2;
                        DateTime.TryParse(drMW["mw_dat_bearbeitet"].ToString(), out dt2);
                        mw.datumLetzteBearbeitung = dt2;

                        string id = drMW["mw_bu_indi_id"].ToString()?.Trim();

                        // The exemplar must already be saved, which holds because
                        // ImportInsertToBu_Besta runs earlier; with no match the entry is saved
                        // without an exemplar.
                        est_exemplar ex = context.BU_Indi.Where(e => e.id == id).FirstOrDefault();
                        if (ex != null)
                        {
                            mw.exemplar = ex;
                        }

                        mw.id = drMW["mw_id"].ToString()?.Trim();
                        mw.status = (StatusMW)Enum.Parse(typeof(StatusMW), drMW["mw_status"].ToString()?.Trim());

                        double dbl = 0;
                        // A missing or non-numeric id parses as 0 and takes the student branch.
                        // Example: 9000000123 is at or above the bound and is kept unchanged as a
                        // Mobil id; 1234 becomes a student id passed through GetSchIdASV.
                        double.TryParse(drMW["mw_sch_id"].ToString(), out dbl);

                        if (dbl >= 9000000000)
                        {
                            mw.personart = PersonArt.Mobil;
                            mw.personid = drMW["mw_sch_id"].ToString().Trim();
                        }
                        else
                        {
                            mw.personart = PersonArt.Schueler;
                            mw.personid = GetSchIdASV(drMW["mw_sch_id"].ToString().Trim());
                        }

                        context.BU_Mahnwesen.Add(mw);
                        context.SaveChanges();
                    }
                }
            }
        }

        /// <summary>
        /// imports the Datenobjekt update informations
        /// </summary>
        private void ImportInsertToBU_Update()
        {
            // m_dsBU_Update is filled only by DoRuecksicherung1ReadASV, so on the older restore
            // path this returns at once.
            if (m_dsBU_Update == null) return;
            if (m_dsBU_Update.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    // Each row is added and saved even when one of its fields fails to parse; the
                    // fields after the failing one keep their defaults.
                    foreach (DataRow drMW in m_dsBU_Update.Tables[0].Rows)
                    {
                        est_Update dattype = new est_Update();
                        try
                        {
                            dattype.ausgefuehrtam = DateTime.Parse(drMW["ausgefuehrtam"].ToString());
                            dattype.ausgeführt = bool.Parse(drMW["ausgeführt"].ToString());
                            dattype.bezeichnung = drMW["bezeichnung"].ToString()?.Trim();
                            dattype.beschreibung= drMW["beschreibung"].ToString()?.Trim();
                            dattype.nummer= int.Parse(drMW["nummer"].ToString());
                        }
                        catch (Exception ex)
                        {

                        }
                        context.BU_Update.Add(dattype);
                        context.SaveChanges();
                    }
                }
            }
        }

        /// <summary>
        /// imports the locations and locationart informations
        /// </summary>
        private void ImportInsertToBU_Orte()
        {
            // Inserts every location kind first and saves them, so they have database ids. It then
            // inserts each location and links it to the kind whose id equals or_art, so a link is
            // made only where the saved ids equal the or_art values in the file. Any exception
            // ends the whole step and is logged at debug level.
            try
            {
                // Both files must have a table; without kinds, no locations are imported either.
                if (m_dsBU_ORTE.Tables.Count > 0 && m_dsBU_ORTE_ART.Tables.Count > 0)
                {
                    using (var context = new ModelDBInventory())
                    {
                        foreach (DataRow drOrteA in m_dsBU_ORTE_ART.Tables[0].Rows)
                        {
                            est_Orte_Art ortA = new est_Orte_Art();
                            ortA.bezeichnung = drOrteA["OA_BEZEICHNUNG"].ToString();
                            context.BU_Orte_Art.Add(ortA);
                        }

                        context.SaveChanges();

                        foreach (DataRow drOrt in m_dsBU_ORTE.Tables[0].Rows)
                        {
                            est_Ort ort = new est_Ort();
                            ort.bezeichnung = drOrt["OR_BEZEICHNUNG"].ToString();
                            ort.bemerkung = drOrt["or_bemerkung"].ToString();

                            int ort_art = 0;
                            int.TryParse(drOrt["or_art"].ToString(), out ort_art);

                            est_Orte_Art Ortart = context.BU_Orte_Art.Where(oa => oa.id == ort_art).FirstOrDefault();
                            if (Ortart != null)
                            {
                                ort.ortart = Ortart;
                                // Both sides of the relation are set, so the kind's collection and
                                // the location agree within this context.
                                Ortart.orte.Add(ort);
                            }
                            context.BU_Ort.Add(ort);

                            // Each location is saved and ticks the progress bar before the next
                            // row is read.
                            context.SaveChanges();

                            setProgressBarValue();
                        }
                    }
                }

                
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }

        }

        /// <summary>
        /// Imports the older format: one lernmittel per Bestand row, then every Index row with the
        /// same buchid as its exemplars. Each lernmittel is saved before the next row, and Jahrgang
        /// and Schulart are looked up in the database, so a value created for one row is reused by
        /// later rows. Each row has its own try, and a failure is logged at debug level.
        /// </summary>
        public void ImportInsertToBu_Besta()
        {
            if (m_dsBU_BESTA.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drBesta in m_dsBU_BESTA.Tables[0].Rows)
                    {
                        try
                        {
                            est_lernmittel bu_besta = new est_lernmittel();
                            // One tick per lernmittel here and one per matched exemplar below,
                            // which matches the maximum set in StartImportRuecksicherung.
                            setProgressBarValue();
                            bu_besta.buchid = drBesta["buchid"].ToString();
                            bu_besta.isbnnr = drBesta["isbnnr"].ToString();
                            bu_besta.buchtitel1 = drBesta["buchtitel1"].ToString();
                            bu_besta.buchtitel2 = drBesta["buchtitel2"].ToString();
                            bu_besta.autoren = drBesta["autoren"].ToString();
                            bu_besta.verlagbestnr = drBesta["verlagsbestnr"].ToString();
                            // The herausgeber column of the file fills the verlag property.
                            bu_besta.verlag = drBesta["herausgeber"].ToString();
                            bu_besta.auflage = drBesta["auflage"].ToString();
                            bu_besta.anzahl = drBesta["anzahl"].ToString();
                            bu_besta.mindestbestand = drBesta["mindestbestand"].ToString();
                            bu_besta.bestellbestand = drBesta["bestellbestand"].ToString();
                            bu_besta.fuer_lehrer = drBesta["fuer_lehrer"].ToString();
                            bu_besta.fuer_schueler = drBesta["fuer_schueler"].ToString();
                            bu_besta.buchjn = drBesta["buchjn"].ToString();
                            bu_besta.keinepaurueck = drBesta["keinepaurueck"].ToString();
                            bu_besta.bemerkungen = drBesta["bemerkungen"].ToString();

                            string fachid = drBesta["fach"].ToString()?.Trim();

                            if (!string.IsNullOrEmpty(fachid))
                            {
                                // CheckFach returns the saved Fach with that name, or a new
                                // unsaved one that is inserted together with this lernmittel; the
                                // lookup runs in a context of its own.
                                bu_besta.fach = CheckFach(fachid);
                            }

                            try
                            {
                                // ort_id is optional in this format. The cast to string throws for
                                // a cell that is not text, and the inner try catches that, so the
                                // lernmittel is kept without a location.
                                if (drBesta.Table.Columns.Contains("ort_id"))
                                {
                                    int ort_id = 0;
                                    int.TryParse((string)drBesta["ort_id"], out ort_id);
                                    est_Ort ORT = context.BU_Ort.Where(o => o.id == ort_id).FirstOrDefault();
                                    if (ORT != null)
                                    {
                                        bu_besta.ort = ORT;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                log.Debug(ex);
                            }

                            string jgid = drBesta["jahrgang"].ToString()?.Trim();
                            if (!string.IsNullOrEmpty(jgid))
                            {
                                // Looked up by name in the database. When nothing matches, a new
                                // Jahrgang is created, and since the lernmittel is saved right
                                // after, later rows with the same name find and reuse it.
                                est_Jahrgang jg = context.BU_Jahrgang.Where(o => o.bezeichnung == jgid).FirstOrDefault();
                                if (jg != null)
                                {
                                    bu_besta.jahrgang = jg;
                                }
                                else
                                {
                                    bu_besta.jahrgang = new est_Jahrgang();
                                    bu_besta.jahrgang.bezeichnung = drBesta["jahrgang"].ToString().Trim();
                                }
                            }

                            try
                            {
                                // profil_id is matched as a number against saved Profil ids. When
                                // no Profil has that id, a new one is created whose bezeichnung is
                                // the id text.
                                if (drBesta.Table.Columns.Contains("profil_id") && !string.IsNullOrEmpty(drBesta["profil_id"].ToString()?.Trim()))
                                {
                                    int proid = 0;
                                    int.TryParse(drBesta["profil_id"].ToString()?.Trim(), out proid);
                                    est_Profil pro = context.BU_Profil.Where(o => o.id == proid).FirstOrDefault();
                                    if (pro != null)
                                    {
                                        bu_besta.profil = pro;
                                    }
                                    else
                                    {
                                        bu_besta.profil = new est_Profil();
                                        bu_besta.profil.bezeichnung = drBesta["profil_id"].ToString().Trim();
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                log.Debug(ex);
                            }

                            bu_besta.jahrgang_ab = drBesta["jahrgang_ab"].ToString()?.Trim();
                            bu_besta.jahrgang_bis = drBesta["jahrgang_bis"].ToString()?.Trim();

                            bu_besta.listenpreis = drBesta["listenpreis"].ToString()?.Trim();
                            bu_besta.preis_leiher = drBesta["schuelerekpreis"].ToString()?.Trim();
                            bu_besta.preis_schule = drBesta["schulekpreis"].ToString()?.Trim();
                            // preis_ms exists only in some files, so it is read behind a column
                            // check.
                            if (drBesta.Table.Columns.Contains("preis_ms")) bu_besta.preis_ms = drBesta["preis_ms"].ToString()?.Trim();

                            string schuakz = drBesta["schulartkz"].ToString()?.Trim();
                            if (!string.IsNullOrEmpty(schuakz))
                            {
                                // Same pattern as Jahrgang: a Schulart is reused by name or
                                // created, and later rows reuse the created one after the save
                                // below.
                                est_Schulart sch = context.BU_Schulart.Where(o => o.bezeichnung == schuakz).FirstOrDefault();
                                if (sch != null)
                                {
                                    bu_besta.schulart = sch;
                                }
                                else
                                {
                                    bu_besta.schulart = new est_Schulart();
                                    bu_besta.schulart.bezeichnung = schuakz;
                                }
                            }

                            context.BU_Besta.Add(bu_besta);
                            context.SaveChanges();

                            // add all associated exemplars
                            if (m_dsBU_INDI.Tables.Count > 0)
                            {
                                // Each lernmittel scans the whole Index table, so the work grows
                                // with lernmittel times exemplars. Example: 200 lernmittel and
                                // 5000 exemplars mean one million buchid comparisons.
                                foreach (DataRow drExemplar in m_dsBU_INDI.Tables[0].Rows)
                                {
                                    // match
                                    if (bu_besta.buchid.Trim() == drExemplar["buchid"].ToString().Trim())
                                    {
                                        setProgressBarValue();
                                        //buch found, create exemplar
                                        est_exemplar bu_indi = new est_exemplar();
                                        bu_indi.id = drExemplar["id"].ToString();
                                        bu_indi.buchid = drExemplar["buchid"].ToString();
                                        bu_indi.zustand = ConvertStringZuZustand(drExemplar["zustand"].ToString());
                                        bu_indi.verbleib = Mapping.MapVerbleib(drExemplar);

                                        // A date that cannot be parsed is set to localDBMinVal
                                        // explicitly, because TryParse on its own would leave
                                        // DateTime.MinValue.
                                        DateTime dateRueck = localDBMinVal;
                                        if (DateTime.TryParse(drExemplar["rueckdatum"].ToString(), out dateRueck))
                                            bu_indi.rueckdatum = dateRueck;
                                        else
                                            bu_indi.rueckdatum = localDBMinVal;

                                        DateTime dateBez = localDBMinVal;
                                        if (DateTime.TryParse(drExemplar["ausleihdatum"].ToString(), out dateBez))
                                            bu_indi.ausleihdatum = dateBez;
                                        else
                                            bu_indi.ausleihdatum = localDBMinVal;
                                        DateTime dateBest = localDBMinVal;
                                        if (DateTime.TryParse(drExemplar["beschdat"].ToString(), out dateBest))
                                            bu_indi.beschdat = dateBest;
                                        else
                                            bu_indi.beschdat = localDBMinVal;

                                        if (drBesta.Table.Columns.Contains("geloeschtjn"))
                                        {
                                            bu_indi.geloeschtjn = !string.IsNullOrEmpty(drExemplar["geloeschtjn"].ToString()) ? (drExemplar["geloeschtjn"].ToString().ToLower() == "true" ? true : false) : false;
                                        }

                                        if (drBesta.Table.Columns.Contains("deldatum"))
                                        {
                                            DateTime dateDel = localDBMinVal;
                                            if (DateTime.TryParse(drExemplar["deldatum"].ToString(), out dateDel))
                                                bu_indi.deldatum = dateDel;
                                            else
                                                bu_indi.deldatum = localDBMinVal;
                                        }
                                        bu_indi.lernmittel = bu_besta;
                                        try
                                        {
                                            // The older format marks flags with J; any other text,
                                            // including empty, gives false.
                                            bu_indi.inventurjn = (drExemplar["inventurjn"].ToString().ToUpper() == "J" ? true : false);
                                            bu_indi.bcdruckjn = (drExemplar["bcdruckjn"].ToString().ToUpper() == "J" ? true : false);
                                            bu_indi.bemerkungen = drExemplar["bemerkungen"].ToString();
                                            bu_indi.auflage = drExemplar["auflage"].ToString().Trim();

                                            // longlast must exist in both tables; a value that
                                            // cannot be parsed gives 0 years.
                                            if (drBesta.Table.Columns.Contains("longlast") && drExemplar.Table.Columns.Contains("longlast"))
                                            {
                                                int longevity = 0;
                                                int.TryParse(drExemplar["longlast"].ToString(), out longevity);
                                                bu_indi.haltbarkeitJahre = longevity;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            log.Debug(ex);
                                        }

                                        // Person rules: with both ids empty, the exemplar gets
                                        // PersonArt.Inventur and an empty person id. Only a
                                        // student id gives Mobil or Schueler; only a teacher id
                                        // gives Lehrer, mapped through GetLehIdASV. With both ids
                                        // filled no branch runs, and the person fields keep their
                                        // defaults.
                                        if (string.IsNullOrEmpty(drExemplar["leihschuelerid"].ToString().Trim()) && string.IsNullOrEmpty(drExemplar["leihlehrerid"].ToString().Trim()))
                                        {
                                            bu_indi.personid = String.Empty;
                                            bu_indi.personart = PersonArt.Inventur;
                                        }
                                        else if (string.IsNullOrEmpty(drExemplar["leihlehrerid"].ToString().Trim()))
                                        {
                                            double schid = 0.0;
                                            if (Double.TryParse(drExemplar["leihschuelerid"].ToString(), out schid))
                                            {
                                                // Example: student id 900000001 is stored unchanged
                                                // as Mobil; 12345 goes through ManageLogUndPerson
                                                // and the student id map.
                                                if (schid >= 900000000)
                                                {
                                                    bu_indi.personid = schid.ToString();
                                                    bu_indi.personart = PersonArt.Mobil;
                                                }
                                                else
                                                {
                                                    ManageLogUndPerson(drExemplar, bu_indi, context);
                                                }
                                            }
                                            else
                                            {
                                                ManageLogUndPerson(drExemplar, bu_indi, context);
                                            }
                                        }
                                        else if (string.IsNullOrEmpty(drExemplar["leihschuelerid"].ToString().Trim()))
                                        {
                                            bu_indi.personid = GetLehIdASV(drExemplar["leihlehrerid"].ToString().Trim());
                                            bu_indi.personart = PersonArt.Lehrer;
                                        }

                                        // The exemplar is registered both in the collection and in
                                        // the set; the single SaveChanges after the loop writes
                                        // all exemplars of this lernmittel at once.
                                        bu_besta.exemplare.Add(bu_indi);
                                        context.BU_Indi.Add(bu_indi);
                                    }

                                } //for
                            }
                            // If this save fails, the row's catch logs it; the lernmittel, saved
                            // earlier, stays without its exemplars.
                            context.SaveChanges();
                        }
                        catch (Exception ex)
                        {
                            log.Debug(ex);
                        }
                    }
                }
            } //if
        }

        /// <summary>
        /// Marks the exemplar as lent to a Schueler, with leihschuelerid translated through
        /// GetSchIdASV; an id missing from the map is stored unchanged.
        /// </summary>
        private void ManageLogUndPerson(DataRow rowEx, est_exemplar e, ModelDBInventory context)
        {
            string lstel = rowEx["leihschuelerid"].ToString().Trim();

            string val = GetSchIdASV(lstel);

            e.personid = val;
            e.personart = PersonArt.Schueler;
        }

        /// <summary>
        /// imports Log entries
        /// </summary>
        private void ImportInsertToBU_Log()
        {
            // Inserts log entries in batches. Entities are added one by one, and SaveChanges runs
            // every 20th row and once at the end, instead of once per row.
            if (m_dsBU_Log.Tables.Count > 0)
            {
                // The maximum counts batches, not rows: 1000 rows give 50, and the bar ticks once
                // per 20 rows. With fewer than 20 rows the integer division gives 0.
                setProgressBarMaxValue(m_dsBU_Log.Tables[0].Rows.Count / 20);

                using (var context = new ModelDBInventory())
                {
                    int iStatusproc20 = 0;

                    foreach (DataRow dr in m_dsBU_Log.Tables[0].Rows)
                    {
                        // The counter is checked before the current row is added, so each save
                        // writes rows from earlier iterations. Example: on row 20 the save writes
                        // rows 1 to 19; row 20 goes with the next batch, and the final save writes
                        // the rest.
                        iStatusproc20++;
                        if (iStatusproc20 >= 20)
                        {
                            setProgressBarValue();
                            iStatusproc20 = 0;
                            context.SaveChanges();
                        }
                        est_Log bu_log = new est_Log();
                        DateTime dt;
                        DateTime.TryParse(dr["blo_datum"].ToString(), out dt);
                        bu_log.datum = dt;
                        bu_log.exemplarid = dr["blo_bu_indi_id"].ToString()?.Trim();
                        bu_log.lernmittelid = dr["blo_bu_besta_id"].ToString()?.Trim();
                        bu_log.id = dr["bu_log_id"].ToString()?.Trim();
                        // Vorgang and both states are converted from the file text by
                        // Mapping.MapVorgang and ConvertStringZuZustand.
                        bu_log.vorgang = Mapping.MapVorgang(dr["blo_vorgang"].ToString()?.Trim());
                        bu_log.zustandalt = ConvertStringZuZustand(dr["blo_zustand_alt"].ToString()?.Trim());
                        bu_log.zustandjetzt = ConvertStringZuZustand(dr["blo_zustand_neu"].ToString()?.Trim());

                        // Same person rules as in ImportInsertToBU_Mahnwesen, including the
                        // 9000000000 bound; with both ids filled no branch runs, and the entry
                        // keeps its default person fields.
                        if (string.IsNullOrEmpty(dr["blo_sch_id"].ToString()?.Trim()) && string.IsNullOrEmpty(dr["blo_leh_id"].ToString()?.Trim()))
                        {
                            bu_log.personart = PersonArt.Inventur;
                            bu_log.personid = String.Empty;
                        }
                        else if (string.IsNullOrEmpty(dr["blo_leh_id"].ToString()?.Trim()))
                        {
                            double dbl = 0;
                            double.TryParse(dr["blo_sch_id"].ToString(), out dbl);

                            if (dbl >= 9000000000)
                            {
                                bu_log.personart = PersonArt.Mobil;
                                bu_log.personid = dr["blo_sch_id"].ToString().Trim();
                            }
                            else
                            {
                                bu_log.personart = PersonArt.Schueler;
                                bu_log.personid = GetSchIdASV(dr["blo_sch_id"].ToString().Trim());
                            }
                        }
                        else if (string.IsNullOrEmpty(dr["blo_sch_id"].ToString()?.Trim()))
                        {
                            bu_log.personart = PersonArt.Lehrer;
                            bu_log.personid = GetLehIdASV(dr["blo_leh_id"].ToString().Trim());
                        }

                        context.BU_Log.Add(bu_log);
                    }

                    context.SaveChanges();
                }
            }
        }

        /// <summary>
        /// imports praktikanten
        /// </summary>
        private void ImportInsertToBU_PRAKTIKANTEN()
        {
            // One praktikant per row, each saved inside its own try, so a bad row is logged and
            // skipped without affecting the others.
            if (m_dsBU_Praktikanten.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drPraktik in m_dsBU_Praktikanten.Tables[0].Rows)
                    {
                        try
                        {
                            setProgressBarValue();

                            est_praktikant bu_p = new est_praktikant();
                            bu_p.id = drPraktik["pr_id"].ToString()?.Trim();
                            bu_p.name = drPraktik["pr_name"].ToString()?.Trim();
                            bu_p.vorname = drPraktik["pr_vorname"].ToString()?.Trim();
                            bu_p.strasse = drPraktik["pr_strasse"].ToString()?.Trim();
                            bu_p.ort = drPraktik["pr_ort"].ToString()?.Trim();
                            bu_p.plz = drPraktik["pr_plz"].ToString()?.Trim();
                            bu_p.hausnummer = drPraktik["pr_hausnr"].ToString()?.Trim();
                            DateTime dt = localDBMinVal;
                            DateTime.TryParse(drPraktik["pr_geburtstag"].ToString(), out dt);
                            bu_p.geburtstag = dt;
                            // Any value other than W, including empty, gives männlich.
                            bu_p.geschlecht = drPraktik["pr_geschlecht"].ToString() == "W" ? Geschlecht.weiblich : Geschlecht.männlich;
                            // Files without an anlagedatum column get the time of the import.
                            if (drPraktik.Table.Columns.Contains("pr_anlagedatum"))
                            {
                                DateTime anlage = localDBMinVal;
                                DateTime.TryParse(drPraktik["pr_anlagedatum"].ToString(), out anlage);
                                bu_p.anlagedatum = anlage;
                            }
                            else
                            {
                                bu_p.anlagedatum = DateTime.Now;
                            }
                            bu_p.telefon = drPraktik["pr_telefon_1"].ToString();
                            bu_p.email = drPraktik["pr_email"].ToString();
                            bu_p.konfession = drPraktik["pr_konfession"].ToString();
                            bu_p.religion1 = drPraktik["pr_religion_1_id"].ToString();
                            bu_p.religion2 = drPraktik["pr_religion_2_id"].ToString();
                            bu_p.sprache1 = drPraktik["pr_sprache_1"].ToString();
                            bu_p.sprache2 = drPraktik["pr_sprache_2"].ToString();
                            bu_p.sprache3 = drPraktik["pr_sprache_3"].ToString();

                            context.BU_Praktikant.Add(bu_p);
                            context.SaveChanges();
                        }
                        catch (Exception ex1)
                        {
                            log.Error(ex1);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// imports paket informations
        /// </summary>
        private void ImportInsertToBU_PAKET()
        {
            // Inserts one paket per row and links the lernmittel listed for it in BU_PAKET_BESTA.
            // A link matches paket_id to the paket's id and besta_id to a saved lernmittel's
            // buchid, so lernmittel must already be saved. A Jahrgang is always created new here,
            // not looked up, so each paket with a Jahrgang gets its own row.
            if (m_dsBU_PAKET.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drPaket in m_dsBU_PAKET.Tables[0].Rows)
                    {
                        setProgressBarValue();

                        est_Paket paket = new est_Paket();
                        paket.bezeichnung = drPaket["paket_bez"].ToString()?.Trim();

                        string fachbez = drPaket["fach"].ToString()?.Trim();

                        if (!string.IsNullOrEmpty(fachbez))
                        {
                            paket.fach = CheckFach(fachbez);
                        }

                        if (!String.IsNullOrEmpty(drPaket["jahrgang"].ToString()?.Trim()))
                        {
                            paket.jahrgang = new est_Jahrgang();
                            paket.jahrgang.bezeichnung = drPaket["jahrgang"].ToString().Trim();
                        }

                        paket.id = drPaket["id"].ToString()?.Trim();
                        int sort;
                        // sort is set only when the column exists and holds an integer; otherwise
                        // it keeps its default.
                        if (drPaket.Table.Columns.Contains("sort") && int.TryParse(drPaket["sort"].ToString(), out sort))
                        {
                            paket.sort = int.Parse(drPaket["sort"].ToString());
                        }

                        paket.schulart = drPaket["schulart"].ToString().Trim();

                        // Each paket scans every link row; a link whose buchid was not imported is
                        // skipped.
                        foreach (DataRow drPaketBesta in m_dsBU_PAKET_BESTA.Tables[0].Rows)
                        {
                            string score_id = drPaketBesta["besta_id"].ToString()?.Trim();

                            if (drPaketBesta["paket_id"].ToString()?.Trim() == paket.id)
                            {
                                est_lernmittel bu_besta_para = context.BU_Besta.Where(u => u.buchid == score_id).FirstOrDefault();

                                if (bu_besta_para != null)
                                {
                                    paket.lernmittel.Add(bu_besta_para);
                                }
                            }
                        }

                        context.BU_Paket.Add(paket);
                        context.SaveChanges();
                    }
                }
            }
        }

        /// <summary>
        /// imports gruppe informations
        /// </summary>
        private void ImportInsertToBU_GRUPPE()
        {
            // Inserts one group per row, with its Fach found by name or created, a new Jahrgang,
            // and its members from BU_GRUPPE_PERSON. All members are recorded as Schueler. Each
            // group is saved on its own, which also writes its member rows through the personen
            // collection.
            if (m_dsBU_GRUPPE.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drGruppe in m_dsBU_GRUPPE.Tables[0].Rows)
                    {
                        est_Gruppe gruppe = new est_Gruppe();
                        gruppe.bezeichnung = drGruppe["gruppe_bez"].ToString()?.Trim();

                        string fachid = drGruppe["fach"].ToString()?.Trim();

                        if (!string.IsNullOrEmpty(fachid))
                        {
                            est_Fach fach = context.BU_Fach.Where(u => u.bezeichnung == fachid).FirstOrDefault();
                            if (fach == null)
                            {
                                gruppe.fach = new est_Fach();
                                gruppe.fach.bezeichnung = drGruppe["fach"].ToString().Trim();
                            }
                            else
                            {
                                gruppe.fach = fach;
                            }
                        }

                        if (!String.IsNullOrEmpty(drGruppe["jahrgang"].ToString()?.Trim()))
                        {
                            gruppe.jahrgang = new est_Jahrgang();
                            gruppe.jahrgang.bezeichnung = drGruppe["jahrgang"].ToString().Trim();
                        }

                        gruppe.schulart = drGruppe["schulart"].ToString().Trim();

                        if (dsBU_GRUPPE_Person.Tables.Count > 0)
                        {
                            DataRowCollection drColGruppePerson;
                            drColGruppePerson = dsBU_GRUPPE_Person.Tables[0].Rows;

                            foreach (DataRow drGruppePerson in drColGruppePerson)
                            {
                                // Members are found by comparing gruppe_id with the group's id
                                // column from the file.
                                if (drGruppePerson["gruppe_id"].ToString()?.Trim() == drGruppe["id"].ToString()?.Trim())
                                {
                                    string personid = drGruppePerson["schueler_id"].ToString()?.Trim();

                                    est_Gruppe_Personen gp = new est_Gruppe_Personen();
                                    gp.personArt = PersonArt.Schueler;
                                    gp.personid = personid;
                                    gp.gruppe = gruppe;
                                    gruppe.personen.Add(gp);
                                }
                            }
                        }

                        context.BU_Gruppe.Add(gruppe);
                        context.SaveChanges();
                    }
                }
            }
        }


        /// <summary>
        /// Looks up a Fach by exact name in a short-lived context of its own. When none exists, it
        /// returns a new unsaved Fach with the trimmed name, which is inserted with whatever entity
        /// it is attached to. Callers pass names that are already trimmed.
        /// </summary>
        private est_Fach CheckFach(string fachbez)
        {
            using (var context = new ModelDBInventory())
            {
                est_Fach fa = context.BU_Fach.Where(u => u.bezeichnung == fachbez).FirstOrDefault();
                if (fa == null)
                {
                    return new est_Fach() { bezeichnung = fachbez.Trim() };
                }
                else
                {
                    return fa;
                }
            }
        }



        /// <summary>
        /// imports students
        /// </summary>
        private void ImportInsertToSchuelerInv3(bool FromXML = false)
        {
            // Runs only for sp2. All existing students are deleted and saved first. Then each row
            // is mapped, added and saved on its own, with failures logged per row. Without
            // FromXML, each saved student also gets a class membership from the row's klasse
            // column.
            if (ConfigurationDatabase.GetSVPrg() != HostProgramm.sp2) return;

            if (m_dsbu_schueler.Tables.Count > 0)
            {
                using (var context = new ModelDBStandalone())
                {
                    context.DbSchueler.RemoveRange(context.DbSchueler.ToList());
                    context.SaveChanges();

                    foreach (DataRow row in m_dsbu_schueler.Tables[0].Rows)
                    {
                        try
                        {
                            //create student entity from spalten sicherung
                            SASchueler tmpsch = MAPSASchuelerFromDataRow(row);

                            //add to inv db
                            var tmpschue = context.DbSchueler.Add(tmpsch);
                            context.SaveChanges();

                            //add stud class for actual student data
                            if (FromXML == false)
                            {
                                // Passes the tracked entity returned by Add, so the membership
                                // uses the id just saved.
                                GenerateKlasseFromDB(context, row, tmpschue);
                            }
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Replaces all teachers with the rows of the older teacher file. When both vornamen and
        /// vorname, or both nachname and name, exist, the later check wins. gebdat is set to the
        /// time of the import, since no birth date column is read.
        /// </summary>
        private void ImportInsertToLehrerInv3()
        {
            if (ConfigurationDatabase.GetSVPrg() != HostProgramm.sp2) return;

            if (m_dsbu_lehrer.Tables.Count > 0)
            {
                using (var context = new ModelDBStandalone())
                {
                    context.DbLehrer.RemoveRange(context.DbLehrer.ToList());
                    context.SaveChanges();

                    foreach (DataRow row in m_dsbu_lehrer.Tables[0].Rows)
                    {
                        try
                        {
                            //create teacher entity from spalten sicherung
                            SALehrer tmpsch = new SALehrer();
                            tmpsch.id = row["ID"].ToString();
                            if (row.Table.Columns.Contains("vornamen"))
                            {
                                tmpsch.vorname = row["vornamen"].ToString();
                            }
                            if (row.Table.Columns.Contains("vorname"))
                            {
                                tmpsch.vorname = row["vorname"].ToString();
                            }
                            if (row.Table.Columns.Contains("nachname"))
                            {
                                tmpsch.name = row["nachname"].ToString();
                            }
                            if (row.Table.Columns.Contains("name"))
                            {
                                tmpsch.name = row["name"].ToString();
                            }
                            tmpsch.gebdat = DateTime.Now;

                            //add to inv db
                            context.DbLehrer.Add(tmpsch);
                            context.SaveChanges();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }
        private void ImportInsertToLehrerInv4()
        {
            if (ConfigurationDatabase.GetSVPrg() != HostProgramm.sp2) return;

            // Reads sa_lehrer.xml at this point rather than in a read stage; StartImportSicherung
            // writes that file for both host programs.
            m_dsbu_lehrer.ReadXml(this.pathSourceDirectory + @"\" + "sa_lehrer.xml");

            if (m_dsbu_lehrer.Tables.Count > 0)
            {
                // The maximum becomes the teacher count, with one tick per saved teacher.
                setProgressBarMaxValue(m_dsbu_lehrer.Tables[0].Rows.Count);

                using (var context = new ModelDBStandalone())
                {
                    context.DbLehrer.RemoveRange(context.DbLehrer.ToList());
                    context.SaveChanges();

                    foreach (DataRow row in m_dsbu_lehrer.Tables[0].Rows)
                    {
                        try
                        {
                            //create teacher entity from spalten sicherung
                            SALehrer tmpsch = new SALehrer();
                            tmpsch.id = row["ID"].ToString();
                            if (row.Table.Columns.Contains("vorname"))
                            {
                                tmpsch.vorname = row["vorname"].ToString();
                            }
                            if (row.Table.Columns.Contains("name"))
                            {
                                tmpsch.name = row["name"].ToString();
                            }
                            // row[gebdat] throws when the column is missing, so that teacher is
                            // logged and skipped; a value that cannot be parsed leaves gebdat at
                            // its default.
                            DateTime dt;
                            if (DateTime.TryParse(row["gebdat"].ToString(), out dt))
                            {
                                tmpsch.gebdat = dt;
                            }

                            //add to inv db
                            context.DbLehrer.Add(tmpsch);
                            context.SaveChanges();
                            setProgressBarValue();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Rebuilds classes, students and memberships from the sa_ files. sa_schueler.xml and
        /// sa_klassen.xml are read outside any try, so a missing one reaches the catch in
        /// DoRuecksicherung2MapASV. Memberships come from sa_schueler_klassen.xml when it has a
        /// table. Otherwise they come from sa_schueler_schuljahr.xml, whose class group ids are
        /// resolved to class ids through sa_klassengruppe.xml.
        /// </summary>
        private void ImportInsertToSchuelerKlassenInv4()
        {
            // Import only if Calling program is Inv4!!!
            if (ConfigurationDatabase.GetSVPrg() != HostProgramm.sp2) return;
            string path = this.pathSourceDirectory;

            m_dsbu_schueler.ReadXml(path + @"\" + "sa_schueler.xml");

            DataSet m_dsbu_klassen = new DataSet();
            m_dsbu_klassen.ReadXml(path + @"\" + "sa_klassen.xml");

            DataSet m_dsbu_schuelerinklassen = new DataSet();

            if (File.Exists(path + @"\" + "sa_schueler_klassen.xml"))
            {
                m_dsbu_schuelerinklassen.ReadXml(path + @"\" + "sa_schueler_klassen.xml");
            }

            DataSet m_dsbu_klassluekyg = new DataSet();

            if (File.Exists(path + @"\" + "sa_klassengruppe.xml"))
            {
                m_dsbu_klassluekyg.ReadXml(path + @"\" + "sa_klassengruppe.xml");
            }

            DataSet m_dsbu_schueljahrkyg = new DataSet();
            if (File.Exists(path + @"\" + "sa_schueler_schuljahr.xml"))
            {
                m_dsbu_schueljahrkyg.ReadXml(path + @"\" + "sa_schueler_schuljahr.xml");
            }

            // The layout checks below return from the whole method, so a class file in an
            // unexpected layout also skips students and memberships.
            if (m_dsbu_klassen.Tables.Count > 0)
            {
                // some error checks
                if (!m_dsbu_klassen.Tables[0].Columns.Contains("ID")) return;
                if (!m_dsbu_klassen.Tables[0].Columns.Contains("bezeichnung")) return;
                // This file should be older than Inv 3.0 Format! Therefore this column are anecdote
                if (m_dsbu_klassen.Tables[0].Columns.Contains("klassenname")) return;


                using (var context = new ModelDBStandalone())
                {
                    // Students, memberships and classes are all deleted in one save before the
                    // classes are refilled; the student and membership loops below only add rows.
                    context.DbSchueler.RemoveRange(context.DbSchueler.ToList());
                    context.Dbschueler_in_klassen.RemoveRange(context.Dbschueler_in_klassen.ToList());
                    context.DbKlassen.RemoveRange(context.DbKlassen.ToList());

                    context.SaveChanges();

                    setProgressBarMaxValue(m_dsbu_klassen.Tables[0].Rows.Count);

                    foreach (DataRow row in m_dsbu_klassen.Tables[0].Rows)
                    {
                        try
                        {
                            string klbz = row["bezeichnung"].ToString().Trim();

                            // Classes are deduplicated by name. A second row with the same
                            // bezeichnung is skipped, and in the membership step its file id
                            // resolves to the first class with that name.
                            if (context.DbKlassen.Where(s => s.bezeichnung == klbz).ToList().Count == 0)
                            {
                                SAklassen tmpkrz = new SAklassen();
                                tmpkrz.id = row["ID"].ToString().Trim();
                                tmpkrz.bezeichnung = row["bezeichnung"].ToString().Trim();
                                context.DbKlassen.Add(tmpkrz);
                                context.SaveChanges();
                            }
                            setProgressBarValue();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }

            if (m_dsbu_schueler.Tables.Count > 0)
            {
                int iPos = m_dsbu_schueler.Tables[0].Rows.Count;

                setProgressBarMaxValue(iPos);

                using (var context = new ModelDBStandalone())
                {
                    foreach (DataRow row in m_dsbu_schueler.Tables[0].Rows)
                    {
                        try
                        {
                            //create student entity from spalten sicherung
                            SASchueler tmpsch = MAPSASchuelerFromDataRow(row);

                            //add to inv db
                            context.DbSchueler.Add(tmpsch);
                            context.SaveChanges();
                            setProgressBarValue();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }

            // Each membership row finds its class in the file by id, then the saved class by name,
            // because a duplicate name may have been saved under another row's id. A row whose
            // class is not found keeps klasse_id unset.
            if (m_dsbu_schuelerinklassen.Tables.Count > 0)
            {
                setProgressBarMaxValue(m_dsbu_schuelerinklassen.Tables[0].Rows.Count);

                using (var context = new ModelDBStandalone())
                {
                    foreach (DataRow row in m_dsbu_schuelerinklassen.Tables[0].Rows)
                    {
                        try
                        {
                            SAschueler_klassen tmpsk = new SAschueler_klassen();
                            if (row.Table.Columns.Contains("id"))
                            {
                                // The id is taken from the file only when it has an id column;
                                // Int32.Parse throws on non-numeric text, and that row is logged
                                // and skipped.
                                tmpsk.id = Int32.Parse(row["id"].ToString());
                            }


                            foreach (DataRow drBESA in m_dsbu_klassen.Tables[0].Rows)
                            {
                                // The id lookup finds the column written as ID in the checks
                                // above, because DataRow falls back to a case-insensitive column
                                // match.
                                if (drBESA["id"].ToString() == row["klasse_id"].ToString())
                                {
                                    string klbez = drBESA["bezeichnung"].ToString();
                                    SAklassen klasse = context.DbKlassen.Where(s => s.bezeichnung == klbez).FirstOrDefault();

                                    if (klasse != null)
                                    {
                                        tmpsk.klasse_id = klasse.id;
                                        break;
                                    }
                                }
                            }
                            if (row.Table.Columns.Contains("schueler_id"))
                            {
                                tmpsk.schueler_id = row["schueler_id"].ToString();
                            }

                            context.Dbschueler_in_klassen.Add(tmpsk);
                            context.SaveChanges();
                            setProgressBarValue();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
                // When sa_schueler_klassen.xml supplied the memberships, the school year file is
                // not used.
                return;
            }
            if (m_dsbu_schueljahrkyg.Tables.Count > 0)
            {
                setProgressBarMaxValue(m_dsbu_schueljahrkyg.Tables[0].Rows.Count);
                using (var context = new ModelDBStandalone())
                {
                    // Memberships built from school years get sequential ids, starting at 1 in
                    // file order.
                    int intval = 0;
                    foreach (DataRow row in m_dsbu_schueljahrkyg.Tables[0].Rows)
                    {
                        intval++;

                        try
                        {
                            SAschueler_klassen tmpsk = new SAschueler_klassen();
                            tmpsk.id = intval;

                            foreach (DataRow rowkyg in m_dsbu_klassluekyg.Tables[0].Rows)
                            {
                                if (rowkyg["id"].ToString() == row["klassengruppe_id"].ToString())
                                {
                                    tmpsk.klasse_id = rowkyg["klasse_id"].ToString();
                                    break;
                                }
                            }

                            if (row.Table.Columns.Contains("schueler_stamm_id"))
                            {
                                tmpsk.schueler_id = row["schueler_stamm_id"].ToString();
                            }
                            context.Dbschueler_in_klassen.Add(tmpsk);
                            context.SaveChanges();
                            setProgressBarValue();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }



                }
            }
        }

        /// <summary>
        /// Builds a student from whichever column names the file uses. Later checks override
        /// earlier ones: Schüler-Id wins over ID, vorname over vornamen, and name over nachname
        /// over Familienname. A missing birthday defaults to the import time and a missing religion
        /// to 0. A non-numeric religion_id makes Int32.Parse throw, and the callers catch that per
        /// row, so the student is skipped.
        /// </summary>
        private SASchueler MAPSASchuelerFromDataRow(DataRow row)
        {
            SASchueler tmpsch = new SASchueler();

            if (row.Table.Columns.Contains("ID"))
            {
                tmpsch.id = row["ID"].ToString();
            }
            if (row.Table.Columns.Contains("Schüler-Id"))
            {
                tmpsch.id = row["Schüler-Id"].ToString();
            }
            if (row.Table.Columns.Contains("vornamen"))
            {
                tmpsch.vorname = row["vornamen"].ToString();
            }
            if (row.Table.Columns.Contains("vorname"))
            {
                tmpsch.vorname = row["vorname"].ToString();
            }
            if (row.Table.Columns.Contains("Familienname"))
            {
                tmpsch.name = row["Familienname"].ToString();
            }
            if (row.Table.Columns.Contains("nachname"))
            {
                tmpsch.name = row["nachname"].ToString();
            }
            if (row.Table.Columns.Contains("name"))
            {
                tmpsch.name = row["name"].ToString();
            }
            if (row.Table.Columns.Contains("email1"))
            {
                tmpsch.email1 = row["email1"].ToString();
            }
            // geburtsdatum nicht zwingend
            tmpsch.geburtstag = DateTime.Now;
            if (row.Table.Columns.Contains("geburtstag"))
            {
                DateTime tmpdt = DateTime.Now;
                if (DateTime.TryParse(row["geburtstag"].ToString(), out tmpdt))
                {
                    tmpsch.geburtstag = tmpdt;
                }
            }
            tmpsch.religion_id = 0;
            if (row.Table.Columns.Contains("religion_id"))
            {
                if (!string.IsNullOrEmpty(row["religion_id"].ToString()))
                {
                    tmpsch.religion_id = Int32.Parse(row["religion_id"].ToString());
                }
            }

            return tmpsch;
        }

        /// <summary>
        /// create student class entry from a Inv2.6 reserve from xml file data
        /// create classes and there building of data
        /// schildequivalenz
        /// </summary>
        private void CreateKlasseFromXML()
        {
            // create klasses
            using (var context = new ModelDBStandalone())
            {
                // Classes are replaced wholesale from m_dsKlassen. The id comes from the first
                // column by position and the name from bezeichnung, and all classes are saved in
                // one SaveChanges.
                context.DbKlassen.RemoveRange(context.DbKlassen.ToList());
                context.SaveChanges();

                foreach (DataRow row in m_dsKlassen.Tables[0]?.Rows)
                {
                    SAklassen tmpkla = new SAklassen();
                    tmpkla.id = row[0].ToString();
                    tmpkla.bezeichnung = row["bezeichnung"].ToString();
                    context.DbKlassen.Add(tmpkla);
                }

                context.SaveChanges();
            }

            // map schueler und klasse
            using (var context = new ModelDBStandalone())
            {
                // Memberships are replaced in a second context. The student id is read from the
                // second column and the class id from the third, by position, so the column order
                // of the file matters.
                context.Dbschueler_in_klassen.RemoveRange(context.Dbschueler_in_klassen.ToList());
                context.SaveChanges();

                foreach (DataRow row in m_dsSchuelerinKlassen.Tables[0]?.Rows)
                {
                    SAschueler_klassen tmpsk = new SAschueler_klassen();
                    tmpsk.schueler_id = row[1].ToString();
                    tmpsk.klasse_id = row[2].ToString();
                    context.Dbschueler_in_klassen.Add(tmpsk);
                }
                context.SaveChanges();
            }
        }

        /// <summary>
        /// Puts a student into the class named in the row's klasse column, or into unsortiert when
        /// the file has no such column. A missing class is created with its name as id, saved, and
        /// read back. Saving at once lets later students of the same class find it. Example: three
        /// students with klasse 5a create one class 5a and three memberships.
        /// </summary>
        private static void GenerateKlasseFromDB(ModelDBStandalone context, DataRow row, SASchueler tmpsch)
        {
            // some times we have no klasse data for a student wir create a simple unknown class for each student
            string klass = "unsortiert";
            if (row.Table.Columns.Contains("klasse"))
            {
                klass = row["klasse"].ToString();
            }

            SAklassen lkl = context.DbKlassen.Where(k => k.bezeichnung == klass).FirstOrDefault();

            if (lkl == null)
            {
                SAklassen tmpkla = new SAklassen();
                tmpkla.bezeichnung = klass;
                tmpkla.id = klass;

                context.DbKlassen.Add(tmpkla);
                context.SaveChanges();
                lkl = context.DbKlassen.Where(k => k.bezeichnung == klass).FirstOrDefault();
            }

            SAschueler_klassen tmpsk = new SAschueler_klassen();
            tmpsk.schueler_id = tmpsch.id;
            tmpsk.klasse_id = lkl.id;

            context.Dbschueler_in_klassen.Add(tmpsk);
            context.SaveChanges();
        }

        #region for ASV

        /// <summary>
        /// imports the Mahnwesen data for ASV
        /// </summary>
        private void ImportInsertToBU_MahnwesenASV()
        {
            // Inserts Mahnwesen entries from est_mahnwesen.xml. The file points to its exemplar by
            // index, so the exemplar row is found in m_dsBU_INDI first and its id is then looked
            // up among saved exemplars. Each row has its own try, so a bad row is logged and
            // skipped.
            if (m_dsBU_MAHNWESEN.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drMW in m_dsBU_MAHNWESEN.Tables[0].Rows)
                    {
                        try
                        {
                            est_Mahnwesen mw = new est_Mahnwesen();
                            if (drMW.Table.Columns.Contains("bemerkung")) mw.bemerkung = drMW["bemerkung"].ToString()?.Trim();

                            DateTime dt;
                            DateTime.TryParse(drMW["datumanlage"].ToString(), out dt);
                            mw.datumAnlage = dt;

                            DateTime dt2;
                            DateTime.TryParse(drMW["datumletztebearbeitung"].ToString(), out dt2);
                            mw.datumLetzteBearbeitung = dt2;

                            string id = drMW["exemplar_index"].ToString();

                            // The scan stops at the first matching index even when no saved
                            // exemplar has that id; the entry is then saved without an exemplar.
                            foreach (DataRow drEX in m_dsBU_INDI.Tables[0].Rows)
                            {
                                if (drEX["index"].ToString() == id)
                                {
                                    string idString = drEX["id"].ToString()?.Trim();
                                    est_exemplar ex = context.BU_Indi.Where(e => e.id == idString).FirstOrDefault();
                                    if (ex != null)
                                    {
                                        mw.exemplar = ex;
                                    }
                                    break;
                                }
                            }

                            mw.id = drMW["id"].ToString()?.Trim();
                            // sort is required: int.Parse throws for empty text. status and
                            // personart are parsed as enum names or numbers with case taken into
                            // account.
                            mw.sort = int.Parse(drMW["sort"].ToString());
                            mw.status = (StatusMW)Enum.Parse(typeof(StatusMW), drMW["status"].ToString());
                            mw.personart = (PersonArt)Enum.Parse(typeof(PersonArt), drMW["personart"].ToString());
                            mw.personid = drMW["personid"].ToString();

                            context.BU_Mahnwesen.Add(mw);
                            context.SaveChanges();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// imports Log entries
        /// </summary>
        private void ImportInsertToBU_LogASV()
        {
            // Accepts both the current column names (datum, exemplarid and the others) and the
            // older blo_ names, checked column by column. Each entry is saved on its own and ticks
            // once, against a maximum equal to the row count.
            if (m_dsBU_Log.Tables.Count > 0)
            {
                setProgressBarMaxValue(m_dsBU_Log.Tables[0].Rows.Count);

                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow dr in m_dsBU_Log.Tables[0].Rows)
                    {
                        try
                        {
                            est_Log bu_log = new est_Log();
                            DateTime dt;
                            if (m_dsBU_Log.Tables[0].Columns.Contains("datum"))
                            {
                                DateTime.TryParse(dr["datum"].ToString(), out dt);
                            }
                            else { DateTime.TryParse(dr["blo_datum"].ToString(), out dt); }
                            bu_log.datum = dt;
                            if (m_dsBU_Log.Tables[0].Columns.Contains("exemplarid"))
                            {
                                bu_log.exemplarid = dr["exemplarid"].ToString()?.Trim();
                            }
                            else
                            {
                                bu_log.exemplarid = dr["blo_bu_indi_id"].ToString()?.Trim();
                            }
                            if (m_dsBU_Log.Tables[0].Columns.Contains("lernmittelid"))
                            {
                                bu_log.lernmittelid = dr["lernmittelid"].ToString()?.Trim();
                            }
                            else { bu_log.lernmittelid = dr["blo_bu_besta_id"].ToString()?.Trim(); }

                            if (m_dsBU_Log.Tables[0].Columns.Contains("vorgang"))
                            {
                                // MapVorgangASV accepts enum names, numbers or single-letter
                                // codes.
                                bu_log.vorgang = MapVorgangASV(dr["vorgang"].ToString()?.Trim());
                            }
                            else
                            {
                                bu_log.vorgang = MapVorgangASV(dr["blo_vorgang"].ToString()?.Trim());
                            }

                            try
                            {
                                // The catch also covers a missing column, since row access by an
                                // unknown name throws; the state then falls back to unbekannt.
                                if (m_dsBU_Log.Tables[0].Columns.Contains("zustandalt"))
                                {
                                    bu_log.zustandalt = MapZustandASV(dr["zustandalt"].ToString());
                                }
                                else { bu_log.zustandalt = MapZustandASV(dr["blo_zustand_alt"].ToString()); }
                            }
                            catch (Exception ex)
                            {
                                bu_log.zustandalt = enumLernmittelZustand.unbekannt;
                            }
                            try
                            {
                                if (m_dsBU_Log.Tables[0].Columns.Contains("zustandjetzt"))
                                {
                                    bu_log.zustandjetzt = MapZustandASV(dr["zustandjetzt"].ToString());
                                }
                                else { bu_log.zustandjetzt = MapZustandASV(dr["blo_zustand_neu"].ToString()); }
                            }
                            catch (Exception ex)
                            {
                                bu_log.zustandjetzt = enumLernmittelZustand.unbekannt;
                            }

                            try
                            {
                                string sch = "";
                                string leh = "";
                                string pa = "";


                                // With the older columns, a numeric person kind code is chosen
                                // from which id is filled, and MapPersonArt parses it by value.
                                // With the newer columns, personid fills both sch and leh, so the
                                // stored id is personid and the kind comes from the personart
                                // column.
                                if (m_dsBU_Log.Tables[0].Columns.Contains("blo_sch_id"))
                                {
                                    sch = (dr["blo_sch_id"].ToString()?.Trim());
                                    leh = (dr["blo_leh_id"].ToString()?.Trim());
                                    if (string.IsNullOrEmpty(leh) && string.IsNullOrEmpty(sch))
                                    {
                                        pa = "16";
                                    }
                                    else { if (string.IsNullOrEmpty(leh)) { pa = "4"; } else { pa = "2"; } }
                                }
                                else
                                {
                                    sch = (dr["personid"].ToString()?.Trim());
                                    leh = (dr["personid"].ToString()?.Trim());
                                    pa = (dr["personart"].ToString());
                                }

                                // Both ids empty gives PersonArt.Inventur with an empty id,
                                // whichever format the file has.
                                if (string.IsNullOrEmpty(leh) && string.IsNullOrEmpty(sch))
                                {
                                    bu_log.personart = PersonArt.Inventur;
                                    bu_log.personid = String.Empty;
                                }
                                else
                                {
                                    bu_log.personart = MapPersonArt(pa);
                                    if (string.IsNullOrEmpty(leh))
                                    {
                                        bu_log.personid = sch;
                                    }
                                    else
                                    {
                                        bu_log.personid = leh;
                                    }

                                }

                            }
                            catch (Exception ex)
                            {
                                // A failure here shows a modal message box, which blocks this
                                // thread until it is closed; the entry is still added with the
                                // person fields set so far.
                                System.Windows.MessageBox.Show(ex.Message);
                            }
                            context.BU_Log.Add(bu_log);
                            context.SaveChanges();
                            setProgressBarValue();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Tries an enum name or number first, ignoring case, then the single-letter codes, and
        /// ends with Unknown. A null argument makes Enum.Parse throw, and the switch then returns
        /// Unknown. Example: ruecknahme parses by name, while R fails Enum.Parse and the switch
        /// gives Ruecknahme.
        /// </summary>
        private VorgangVergabe MapVorgangASV(string v)
        {
            try
            {
                return (VorgangVergabe)Enum.Parse(typeof(VorgangVergabe), v, true);
            }
            catch (Exception ex)
            {

            }

            switch (v)
            {
                case "A":
                    return VorgangVergabe.Anlage;
                case "R":
                    return VorgangVergabe.Ruecknahme;
                case "P":
                    return VorgangVergabe.Bezahlung;
                case "X":
                    return VorgangVergabe.LernmittelGeaendert;
                case "U":
                    return VorgangVergabe.UmsortiertInRegal;
                case "S":
                    return VorgangVergabe.Schadbestandteilung;
                case "D":
                    return VorgangVergabe.Verlustanzeige;
                case "N":
                    return VorgangVergabe.Neuvergabebearbeitung;
                case "T":
                    return VorgangVergabe.WiederAmEinsatz;
                case "C":
                    return VorgangVergabe.ColClass;
                default:
                    return VorgangVergabe.Unknown;
            }
        }

        /// <summary>
        /// Checks the letter codes first, then enum names or numbers ignoring case, and returns
        /// unbekannt for anything else, including null and empty text. Example: gut is not a letter
        /// code and parses by name to Gut.
        /// </summary>
        private enumLernmittelZustand MapZustandASV(string v)
        {
            switch (v)
            {
                case "N": return enumLernmittelZustand.Einwandfrei;
                case "-": return enumLernmittelZustand.unbekannt;
                case "U": return enumLernmittelZustand.Unbrauchbar;
                case "G": return enumLernmittelZustand.Gut;
            }

            try
            {

                return (enumLernmittelZustand)Enum.Parse(typeof(enumLernmittelZustand), v, true);
            }
            catch (Exception ex)
            {
            }

            return enumLernmittelZustand.unbekannt;
        }

        /// <summary>
        /// imports gruppe informations for ASV
        /// </summary>
        private void ImportInsertToBU_GRUPPEASV()
        {
            // Inserts one group per row of est_gruppe.xml. Jahrgang and Fach ids are translated
            // through m_dsJahrgang and m_dsFach into names, then looked up among saved rows, so
            // the Jahrgang and Fach imports must run first. An unknown id leaves the reference
            // unset. Each group is saved with its members inside its own try.
            if (m_dsBU_GRUPPE.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drGruppe in m_dsBU_GRUPPE.Tables[0].Rows)
                    {
                        try
                        {
                            est_Gruppe gruppe = new est_Gruppe();
                            if (m_dsBU_GRUPPE.Tables[0].Columns.Contains("bezeichnung")) gruppe.bezeichnung = drGruppe["bezeichnung"].ToString()?.Trim();

                            if (m_dsBU_GRUPPE.Tables[0].Columns.Contains("jahrgang_id"))
                            {
                                string id = drGruppe["jahrgang_id"].ToString()?.Trim();

                                if (!string.IsNullOrEmpty(id) && m_dsJahrgang.Tables.Count > 0)
                                {
                                    // The loop does not stop at the first match; if ids repeat in
                                    // the file, the last matching Jahrgang that exists in the
                                    // database wins.
                                    foreach (DataRow drJAHRG in m_dsJahrgang.Tables[0].Rows)
                                    {
                                        if (id == drJAHRG["id"].ToString())
                                        {
                                            string jgbez = drJAHRG["bezeichnung"].ToString();
                                            est_Jahrgang jaf = context.BU_Jahrgang.Where(o => o.bezeichnung == jgbez).FirstOrDefault();
                                            if (jaf != null)
                                            {
                                                gruppe.jahrgang = jaf;
                                            }

                                        }
                                    }
                                }
                            }
                            // A column that is null in every row is missing from the backup file
                            // (WriteXml leaves it out): the value then stays null.
                            string fachid = m_dsBU_GRUPPE.Tables[0].Columns.Contains("fach_id") ? drGruppe["fach_id"].ToString()?.Trim() : null;

                            gruppe.fach = CheckFachASV(fachid, context);

                            // The as string cast gives null for DBNull or non-text cells, so
                            // schulart stays null instead of becoming empty text.
                            if (m_dsBU_GRUPPE.Tables[0].Columns.Contains("schulart")) gruppe.schulart = (drGruppe["schulart"] as string)?.Trim();
                            if (dsBU_GRUPPE_Person.Tables.Count > 0)
                            {
                                DataRowCollection drColGruppePerson;
                                drColGruppePerson = dsBU_GRUPPE_Person.Tables[0].Rows;

                                foreach (DataRow drGruppePerson in drColGruppePerson)
                                {
                                    if (drGruppePerson["gruppe_id"].ToString()?.Trim() == drGruppe["id"].ToString()?.Trim())
                                    {
                                        string personid = drGruppePerson["personid"].ToString()?.Trim();

                                        est_Gruppe_Personen gp = new est_Gruppe_Personen();

                                        // personArt holds an enum name or number; an unknown value
                                        // throws, and the row's catch skips the whole group.
                                        gp.personArt = MapPersonArt(drGruppePerson["personArt"].ToString());
                                        gp.personid = personid;
                                        gp.gruppe = gruppe;
                                        gruppe.personen.Add(gp);
                                    }
                                }
                            }

                            context.BU_Gruppe.Add(gruppe);
                            context.SaveChanges();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Translates a Fach id from the file into its name through m_dsFach, then returns the
        /// saved Fach with that name. Returns null when the id is null, empty or not in the file,
        /// or when the name is not saved; unlike CheckFach it never creates a Fach. Example:
        /// fach_id 7 whose file row is named Mathematik returns the saved Mathematik entity.
        /// </summary>
        private est_Fach CheckFachASV(string fachbez, ModelDBInventory context)
        {
            long val;
            long.TryParse(fachbez, out val);

            if (m_dsFach.Tables.Count > 0)
            {
                foreach (DataRow drFAT in m_dsFach.Tables[0].Rows)
                {
                    if (fachbez == drFAT["id"].ToString())
                    {
                        string bez = drFAT["bezeichnung"].ToString();
                        est_Fach fa = context.BU_Fach.Where(u => u.bezeichnung == bez).FirstOrDefault();

                        if (fa == null)
                        {
                            return null;
                        }
                        else
                        {
                            return fa;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// imports paket informations for ASV
        /// </summary>
        private void ImportInsertToBU_PAKETASV()
        {
            // Inserts one paket per row of est_paket.xml, resolving Fach and Jahrgang through the
            // file tables and linking lernmittel through the link file. bezeichnung, id and sort
            // are read without a column check, so a missing column, or a sort that is not a
            // number, throws and skips that paket.
            using (var context = new ModelDBInventory())
            {
                if (m_dsBU_PAKET.Tables.Count > 0)
                {
                    foreach (DataRow drPaket in m_dsBU_PAKET.Tables[0].Rows)
                    {
                        try
                        {
                            setProgressBarValue();

                            est_Paket paket = new est_Paket();
                            paket.bezeichnung = drPaket["bezeichnung"].ToString()?.Trim();

                            // A column that is null in every row is missing from the backup file
                            // (WriteXml leaves it out): the value then stays null.
                            if (m_dsBU_PAKET.Tables[0].Columns.Contains("schulart")) paket.schulart = (drPaket["schulart"] as string)?.Trim();

                            string fachbez = m_dsBU_PAKET.Tables[0].Columns.Contains("fach_id") ? drPaket["fach_id"].ToString()?.Trim() : null;

                            if (!string.IsNullOrEmpty(fachbez))
                            {
                                paket.fach = CheckFachASV(fachbez, context);
                            }

                            paket.id = drPaket["id"].ToString()?.Trim();

                            paket.sort = int.Parse(drPaket["sort"].ToString());

                            string id = m_dsBU_PAKET.Tables[0].Columns.Contains("jahrgang_id") ? drPaket["jahrgang_id"].ToString()?.Trim() : null;

                            if (!string.IsNullOrEmpty(id) && m_dsJahrgang.Tables.Count > 0)
                            {
                                foreach (DataRow drJAHRG in m_dsJahrgang.Tables[0].Rows)
                                {
                                    if (id == drJAHRG["id"].ToString())
                                    {
                                        string jgbez = drJAHRG["bezeichnung"].ToString();
                                        est_Jahrgang jaf = context.BU_Jahrgang.Where(o => o.bezeichnung == jgbez).FirstOrDefault();
                                        if (jaf != null)
                                        {
                                            paket.jahrgang = jaf;
                                        }

                                    }
                                }
                            }

                            // Links refer to pakete and lernmittel by index. Each link is resolved
                            // from its index to the lernmittel row, then to its buchid, then to
                            // the saved lernmittel.
                            if (m_dsBU_PAKET_BESTA.Tables.Count > 0)
                            {
                                // Nested scans for each paket: all link rows, then all lernmittel
                                // rows for each matching link. Example: 50 pakete and 2000 links
                                // mean 100000 link comparisons, plus one lernmittel scan per
                                // matching link.
                                foreach (DataRow drPaketBesta in m_dsBU_PAKET_BESTA.Tables[0].Rows)
                                {
                                    string idBesta = drPaketBesta["est_lernmittel_index"].ToString()?.Trim();

                                    if (drPaketBesta["est_paket_index"].ToString()?.Trim() == drPaket["index"].ToString())
                                    {
                                        foreach (DataRow drBESA in m_dsBU_BESTA.Tables[0].Rows)
                                        {
                                            if (drBESA["index"].ToString() == idBesta)
                                            {
                                                string bestaind = drBESA["buchid"].ToString();
                                                est_lernmittel bu_besta_para = context.BU_Besta.Where(u => u.buchid == bestaind).FirstOrDefault();

                                                if (bu_besta_para != null)
                                                {
                                                    paket.lernmittel.Add(bu_besta_para);
                                                }
                                            }
                                        }

                                    }
                                }
                            }

                            context.BU_Paket.Add(paket);
                            context.SaveChanges();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// imports praktikanten
        /// </summary>
        private void ImportInsertToBU_PRAKTIKANTENASV()
        {
            // Praktikanten in the current format: every field except id is optional by column.
            // geschlecht is parsed as an enum name or number ignoring case; an unknown value
            // throws, and that praktikant is skipped.
            if (m_dsBU_Praktikanten.Tables.Count > 0)
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drPraktik in m_dsBU_Praktikanten.Tables[0].Rows)
                    {
                        try
                        {
                            setProgressBarValue();

                            est_praktikant bu_p = new est_praktikant();
                            bu_p.id = drPraktik["id"].ToString()?.Trim();
                            if (drPraktik.Table.Columns.Contains("name")) bu_p.name = drPraktik["name"].ToString()?.Trim();
                            if (drPraktik.Table.Columns.Contains("vorname")) bu_p.vorname = drPraktik["vorname"].ToString()?.Trim();
                            if (drPraktik.Table.Columns.Contains("strasse")) bu_p.strasse = drPraktik["strasse"].ToString()?.Trim();
                            if (drPraktik.Table.Columns.Contains("ort")) bu_p.ort = drPraktik["ort"].ToString()?.Trim();
                            if (drPraktik.Table.Columns.Contains("plz")) bu_p.plz = drPraktik["plz"].ToString()?.Trim();
                            if (drPraktik.Table.Columns.Contains("hausnummer")) bu_p.hausnummer = drPraktik["hausnummer"].ToString()?.Trim();

                            DateTime dt = localDBMinVal;
                            if (drPraktik.Table.Columns.Contains("geburtstag"))
                            {
                                DateTime.TryParse(drPraktik["geburtstag"].ToString(), out dt);
                            }
                            bu_p.geburtstag = dt;
                            if (drPraktik.Table.Columns.Contains("geschlecht")) bu_p.geschlecht = (Geschlecht)Enum.Parse(typeof(Geschlecht), drPraktik["geschlecht"].ToString(), true);
                            if (drPraktik.Table.Columns.Contains("anlagedatum"))
                            {
                                DateTime anlage = localDBMinVal;
                                DateTime.TryParse(drPraktik["anlagedatum"].ToString(), out anlage);
                                bu_p.anlagedatum = anlage;
                            }
                            else
                            {
                                bu_p.anlagedatum = DateTime.Now;
                            }
                            if (drPraktik.Table.Columns.Contains("telefon")) bu_p.telefon = drPraktik["telefon"].ToString();
                            if (drPraktik.Table.Columns.Contains("email")) bu_p.email = drPraktik["email"].ToString();
                            if (drPraktik.Table.Columns.Contains("konfession")) bu_p.konfession = drPraktik["konfession"].ToString();
                            if (drPraktik.Table.Columns.Contains("religion1")) bu_p.religion1 = drPraktik["religion1"].ToString();
                            if (drPraktik.Table.Columns.Contains("religion2")) bu_p.religion2 = drPraktik["religion2"].ToString();
                            if (drPraktik.Table.Columns.Contains("sprache1")) bu_p.sprache1 = drPraktik["sprache1"].ToString();
                            if (drPraktik.Table.Columns.Contains("sprache2")) bu_p.sprache2 = drPraktik["sprache2"].ToString();
                            if (drPraktik.Table.Columns.Contains("sprache3")) bu_p.sprache3 = drPraktik["sprache3"].ToString();

                            context.BU_Praktikant.Add(bu_p);
                            context.SaveChanges();
                        }
                        catch (Exception ex1)
                        {
                            log.Error(ex1);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Imports lernmittel in the current format. Lookup references go through the get Reimport
        /// helpers, in pairs inside a try, so a failed lookup keeps the lernmittel without those
        /// references. After saving, the lernmittel is read back and every exemplar row with the
        /// same buchid is added and saved one by one.
        /// </summary>
        public void ImportInsertToBu_BestaASV()
        {
            if (m_dsBU_BESTA.Tables.Count > 0)
            {
                // The maximum becomes the lernmittel count; only lernmittel tick, not exemplars.
                setProgressBarMaxValue(m_dsBU_BESTA.Tables[0].Rows.Count);

                using (var context = new ModelDBInventory())
                {
                    foreach (DataRow drBesta in m_dsBU_BESTA.Tables[0].Rows)
                    {
                        try
                        {
                            string buchidtmp = "";

                            if (m_dsBU_BESTA.Tables[0].Columns.Contains("buchid"))
                            {
                                buchidtmp = drBesta["buchid"].ToString();
                            }
                            else
                            {
                                // Without a buchid column every row reaches this continue, so no
                                // lernmittel is imported at all.
                                continue;
                            }
                            // Existing buchids are not updated: the first row with a given buchid
                            // wins, and later duplicates are skipped together with their
                            // exemplars.
                            if (context.BU_Besta.Where(s => s.buchid == buchidtmp).FirstOrDefault() == null)
                            {
                                est_lernmittel bu_besta = new est_lernmittel();
                                bu_besta.buchid = buchidtmp;

                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("isbnnr")) bu_besta.isbnnr = drBesta["isbnnr"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("buchtitel1")) bu_besta.buchtitel1 = drBesta["buchtitel1"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("buchtitel2")) bu_besta.buchtitel2 = drBesta["buchtitel2"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("autoren")) bu_besta.autoren = drBesta["autoren"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("verlagbestnr")) bu_besta.verlagbestnr = drBesta["verlagbestnr"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("verlag")) bu_besta.verlag = drBesta["verlag"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("auflage")) bu_besta.auflage = drBesta["auflage"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("herausgeber")) bu_besta.herausgeber = drBesta["herausgeber"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("lmart")) bu_besta.lmart = drBesta["lmart"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("mindestbestand")) bu_besta.mindestbestand = drBesta["mindestbestand"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("bestellbestand")) bu_besta.bestellbestand = drBesta["bestellbestand"].ToString();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("bemerkungen")) bu_besta.bemerkungen = drBesta["bemerkungen"].ToString();

                                try
                                {
                                    getFachReimport2(drBesta, bu_besta, context);
                                    getOrtReimport(context, drBesta, bu_besta);
                                }
                                catch (Exception ex)
                                {
                                    log.Debug(ex);
                                }

                                try
                                {
                                    getJahrgangReimport(context, drBesta, bu_besta);
                                    getProfilReimport(context, drBesta, bu_besta);
                                }
                                catch (Exception ex)
                                {
                                    log.Debug(ex);
                                }
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("jahrgang_ab")) bu_besta.jahrgang_ab = drBesta["jahrgang_ab"].ToString()?.Trim();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("jahrgang_bis")) bu_besta.jahrgang_bis = drBesta["jahrgang_bis"].ToString()?.Trim();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("preis_leiher")) bu_besta.preis_leiher = drBesta["preis_leiher"].ToString()?.Trim();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("preis_schule")) bu_besta.preis_schule = drBesta["preis_schule"].ToString()?.Trim();
                                if (m_dsBU_BESTA.Tables[0].Columns.Contains("preis_ms")) bu_besta.preis_ms = drBesta["preis_ms"].ToString()?.Trim();

                                try
                                {
                                    getSchulartReimport(context, drBesta, bu_besta);
                                }
                                catch (Exception ex)
                                {
                                    log.Debug(ex);
                                }
                                context.BU_Besta.Add(bu_besta);

                                setProgressBarValue();

                                context.SaveChanges();

                                buchidtmp = bu_besta.buchid;

                                // Read back from the database, so the exemplars attach to the
                                // stored entity.
                                bu_besta = context.BU_Besta.Where(s => s.buchid == buchidtmp).FirstOrDefault();

                                // add all associated exemplars
                                if (m_dsBU_INDI.Tables.Count > 0)
                                {
                                    foreach (DataRow drExemplar in m_dsBU_INDI.Tables[0].Rows)
                                    {
                                        try
                                        {
                                            // match
                                            if (bu_besta.buchid.Trim() == drExemplar["buchid"].ToString().Trim())
                                            {
                                                est_exemplar bu_indi = new est_exemplar();

                                                // id and buchid are required columns; without them
                                                // each exemplar row is skipped.
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("id")) bu_indi.id = drExemplar["id"].ToString();
                                                else continue;
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("buchid")) bu_indi.buchid = drExemplar["buchid"].ToString();
                                                else continue;
                                                // zustand and verbleib hold enum names or numbers;
                                                // an unknown value throws, and the exemplar is
                                                // logged and skipped.
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("zustand")) bu_indi.zustand = (enumLernmittelZustand)Enum.Parse(typeof(enumLernmittelZustand), drExemplar["zustand"].ToString(), true);

                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("verbleib")) bu_indi.verbleib = (Verbleib)Enum.Parse(typeof(Verbleib), drExemplar["verbleib"].ToString(), true);
                                                DateTime dateRueck = localDBMinVal;
                                                // default(DateTime) plus 9990 years is the start of
                                                // year 9991; later dates count as invalid.
                                                DateTime oneYear = new DateTime();
                                                oneYear = oneYear.AddYears(9990);
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("rueckdatum")) DateTime.TryParse(drExemplar["rueckdatum"].ToString(), out dateRueck);
                                                // TryParse leaves DateTime.MinValue when the text
                                                // does not parse, so this check also catches such
                                                // text and replaces it with localDBMinVal.
                                                if (dateRueck == DateTime.MaxValue || dateRueck == DateTime.MinValue || dateRueck > oneYear)
                                                    dateRueck = localDBMinVal;

                                                bu_indi.rueckdatum = dateRueck;

                                                DateTime bezahltdatum = localDBMinVal;
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("bezahltdatum")) DateTime.TryParse(drExemplar["bezahltdatum"].ToString(), out bezahltdatum);
                                                if (bezahltdatum == DateTime.MaxValue || bezahltdatum == DateTime.MinValue || bezahltdatum > oneYear)
                                                    bezahltdatum = localDBMinVal;
                                                bu_indi.bezahltdatum = bezahltdatum;

                                                DateTime dateBez = localDBMinVal;
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("ausleihdatum")) DateTime.TryParse(drExemplar["ausleihdatum"].ToString(), out dateBez);
                                                if (dateBez == DateTime.MaxValue || dateBez == DateTime.MinValue || dateRueck > oneYear)
                                                    dateBez = localDBMinVal;
                                                bu_indi.ausleihdatum = dateBez;

                                                bu_indi.beschdat = localDBMinVal;
                                                DateTime dateBest = localDBMinVal;
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("beschdat"))
                                                {
                                                    DateTime.TryParse(drExemplar["beschdat"].ToString(), out dateBest);
                                                    if (dateBest == DateTime.MaxValue || dateBest == DateTime.MinValue || dateRueck > oneYear)
                                                        dateBest = localDBMinVal;

                                                    bu_indi.beschdat = dateBest;
                                                }
                                                try
                                                {
                                                    // The current format stores flags as True or False
                                                    // text, compared case-insensitively; anything else
                                                    // counts as false.
                                                    if (m_dsBU_INDI.Tables[0].Columns.Contains("inventurjn")) bu_indi.inventurjn = (drExemplar["inventurjn"].ToString().ToUpper() == "TRUE" ? true : false);
                                                    if (m_dsBU_INDI.Tables[0].Columns.Contains("bcdruckjn")) bu_indi.bcdruckjn = (drExemplar["bcdruckjn"].ToString().ToUpper() == "TRUE" ? true : false);
                                                    if (m_dsBU_INDI.Tables[0].Columns.Contains("bemerkungen")) bu_indi.bemerkungen = drExemplar["bemerkungen"].ToString();
                                                    if (m_dsBU_INDI.Tables[0].Columns.Contains("auflage")) bu_indi.auflage = drExemplar["auflage"].ToString()?.Trim();
                                                }
                                                catch (Exception ex)
                                                {
                                                    log.Debug(ex);
                                                }

                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("sort"))
                                                {
                                                    int i;
                                                    // A sort that cannot be parsed gives 0.
                                                    int.TryParse(drExemplar["sort"].ToString(), out i);
                                                    bu_indi.sort = i;
                                                }

                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("geloeschtjn"))
                                                {
                                                    bu_indi.geloeschtjn = !string.IsNullOrEmpty(drExemplar["geloeschtjn"].ToString()) ? (drExemplar["geloeschtjn"].ToString().ToLower() == "true" ? true : false) : false;
                                                }

                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("deldatum"))
                                                {
                                                    DateTime dateDel = localDBMinVal;

                                                    DateTime.TryParse(drExemplar["deldatum"].ToString(), out dateDel);
                                                    if (dateDel == DateTime.MaxValue || dateDel == DateTime.MinValue || dateDel > oneYear)
                                                        dateDel = localDBMinVal;

                                                    bu_indi.deldatum = dateDel;
                                                }

                                                // An empty personid gives PersonArt.Inventur.
                                                // Otherwise personart is parsed by MapPersonArt, and
                                                // an unknown value throws and skips the exemplar.
                                                if (m_dsBU_INDI.Tables[0].Columns.Contains("personid"))
                                                {
                                                    if (string.IsNullOrEmpty(drExemplar["personid"].ToString().Trim()))
                                                    {
                                                        bu_indi.personid = string.Empty;
                                                        bu_indi.personart = PersonArt.Inventur;
                                                    }
                                                    else
                                                    {
                                                        bu_indi.personid = drExemplar["personid"].ToString().Trim();

                                                        bu_indi.personart = MapPersonArt(drExemplar["personart"].ToString());
                                                    }
                                                }
                                                else
                                                {
                                                    bu_indi.personid = String.Empty;
                                                    bu_indi.personart = PersonArt.Inventur;
                                                }

                                                bu_indi.lernmittel = bu_besta;
                                                context.BU_Indi.Add(bu_indi);
                                                bu_besta.exemplare.Add(bu_indi);
                                                context.SaveChanges();
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            log.Error(ex);
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            log.Debug(ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Translates schulart_id through the Schulart file into a name and assigns the saved
        /// Schulart with that name. Nothing is assigned when the id, the file row or the saved row
        /// is missing, and the first file row with that id decides.
        /// </summary>
        private void getSchulartReimport(ModelDBInventory context, DataRow row, est_lernmittel l)
        {
            if (m_dsBU_BESTA.Tables[0].Columns.Contains("schulart_id"))
            {
                string sa = row["schulart_id"].ToString()?.Trim();

                if (!string.IsNullOrEmpty(sa) && m_dsSchulart.Tables.Count > 0)
                {
                    foreach (DataRow drFAT in m_dsSchulart.Tables[0].Rows)
                    {
                        if (drFAT["id"].ToString() == sa)
                        {
                            string bezSA = drFAT["bezeichnung"].ToString();
                            est_Schulart sas = context.BU_Schulart.Where(s => s.bezeichnung == bezSA).FirstOrDefault();

                            if (sas != null)
                            {
                                l.schulart = sas;
                                return;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                }                
            }
        }

        /// <summary>
        /// Assigns whatever CheckFachASV finds, which is null when the id cannot be resolved, so an
        /// unresolved id clears nothing but sets fach to null.
        /// </summary>
        private void getFachReimport2(DataRow row, est_lernmittel l, ModelDBInventory context)
        {
            if (m_dsBU_BESTA.Tables[0].Columns.Contains("fach_id"))
            {
                string fachBez = row["fach_id"].ToString()?.Trim();
                if (!string.IsNullOrEmpty(fachBez))
                {
                    l.fach = CheckFachASV(fachBez, context);
                }
            }
        }

        /// <summary>
        /// Matches ort_id against the id column of est_orte.xml, then finds the saved location by
        /// name, so ImportInsertToBU_OrteASV must have run. The first matching file row decides,
        /// whether or not a saved location is found.
        /// </summary>
        private void getOrtReimport(ModelDBInventory context, DataRow row, est_lernmittel l)
        {
            if (row.Table.Columns.Contains("ort_id"))
            {
                if (m_dsBU_ORTE.Tables.Count>0)
                {
                    foreach (DataRow drOrt in m_dsBU_ORTE.Tables[0].Rows)
                    {
                        if (row["ort_id"].ToString() == drOrt["id"].ToString())
                        {
                            string obez = drOrt["bezeichnung"].ToString();
                            est_Ort ort = context.BU_Ort.Where(o => o.bezeichnung == obez).FirstOrDefault();
                            if (ort != null)
                            {
                                l.ort = ort;
                                return;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resolves jahrgang_id through the Jahrgang file to a name and then to a saved Jahrgang.
        /// Every matching file row is checked, so the last one with a saved counterpart wins; when
        /// several saved rows share the name, FirstOrDefault returns one of them.
        /// </summary>
        private void getJahrgangReimport(ModelDBInventory context, DataRow row, est_lernmittel l)
        {
            if (row.Table.Columns.Contains("jahrgang_id"))
            {
                string jg = row["jahrgang_id"].ToString()?.Trim();
                if (!string.IsNullOrEmpty(jg) && m_dsJahrgang.Tables.Count > 0)
                {
                    foreach (DataRow drJAHRG in m_dsJahrgang.Tables[0].Rows)
                    {
                        if (jg == drJAHRG["id"].ToString())
                        {
                            string jgbez = drJAHRG["bezeichnung"].ToString();
                            est_Jahrgang jaf = context.BU_Jahrgang.Where(o => o.bezeichnung == jgbez).FirstOrDefault();
                            if (jaf != null)
                            {
                                l.jahrgang = jaf;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resolves profil_id through the Profil file to a name and then to a saved Profil; the
        /// last matching file row with a saved counterpart wins.
        /// </summary>
        private void getProfilReimport(ModelDBInventory context, DataRow row, est_lernmittel l)
        {
            if (row.Table.Columns.Contains("profil_id"))
            {
                if (!string.IsNullOrEmpty(row["profil_id"].ToString()?.Trim()))
                {
                    string pr = row["profil_id"].ToString();

                    if (m_dsProfil.Tables.Count > 0)
                    {
                        foreach (DataRow drProfil in m_dsProfil.Tables[0].Rows)
                        {
                            if (pr == drProfil["id"].ToString())
                            {
                                string prbez = drProfil["bezeichnung"].ToString();
                                est_Profil prf = context.BU_Profil.Where(o => o.bezeichnung == prbez).FirstOrDefault();
                                if (prf != null)
                                {
                                    l.profil = prf;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// imports the locations and locationart informations for ASV
        /// </summary>
        private void ImportInsertToBU_OrteASV()
        {
            // Inserts one location per row of est_orte.xml and links its kind. ortart_id is
            // matched against the kind file by id, and the kind is then looked up by name among
            // saved rows. Locations are saved together at the end, and any exception ends the
            // whole step and is logged at debug level.
            try
            {
                if (m_dsBU_ORTE.Tables.Count > 0)
                {
                    using (var context = new ModelDBInventory())
                    {
                        foreach (DataRow drOrt in m_dsBU_ORTE.Tables[0].Rows)
                        {
                            est_Ort ort = new est_Ort();
                            if (drOrt.Table.Columns.Contains("BEZEICHNUNG")) ort.bezeichnung = drOrt["BEZEICHNUNG"].ToString();
                            // int.Parse throws on an empty or non-numeric sort, which ends the
                            // whole location step.
                            if (drOrt.Table.Columns.Contains("sort")) ort.sort = int.Parse(drOrt["sort"].ToString());
                            if (drOrt.Table.Columns.Contains("bemerkung")) ort.bemerkung = drOrt["bemerkung"].ToString();

                            int ort_art = 0;
                            if (drOrt.Table.Columns.Contains("ortart_id")) int.TryParse(drOrt["ortart_id"].ToString(), out ort_art);

                            if (m_dsBU_ORTE_ART.Tables.Count > 0)
                            {
                                foreach (DataRow drOrteA in m_dsBU_ORTE_ART.Tables[0].Rows)
                                {
                                    if (drOrteA.Table.Columns.Contains("bezeichnung") && drOrteA.Table.Columns.Contains("id") && drOrt.Table.Columns.Contains("ortart_id") && drOrt["ortart_id"].ToString() == drOrteA["id"].ToString())
                                    {
                                        string bez = drOrteA["bezeichnung"].ToString();
                                        est_Orte_Art Ortart = context.BU_Orte_Art.Where(oaa => oaa.bezeichnung == bez).FirstOrDefault();
                                        if (Ortart != null)
                                        {
                                            ort.ortart = Ortart;
                                            break;
                                        }
                                        else
                                        {
                                            // A kind not yet saved is created from its file row
                                            // and saved at once, so later locations of the same
                                            // kind find it by name.
                                            est_Orte_Art ortA = new est_Orte_Art();
                                            if (drOrteA.Table.Columns.Contains("bezeichnung")) ortA.bezeichnung = drOrteA["bezeichnung"].ToString();
                                            if (drOrteA.Table.Columns.Contains("sort")) ortA.sort = int.Parse(drOrteA["sort"].ToString());

                                            // The new kind is given the id from the file.
                                            ortA.id = int.Parse(drOrteA["id"].ToString());
                                            ort.ortart = ortA;
                                            context.BU_Orte_Art.Add(ortA);
                                            // This save also writes the locations added before it
                                            // in the same context.
                                            context.SaveChanges();
                                            break;
                                        }
                                    }
                                }
                            }
                            context.BU_Ort.Add(ort);

                            setProgressBarValue();
                        }

                        context.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }
        }
        /// <summary>
        /// Inserts each Fach from est_fach.xml unless one with the same name is already saved, and
        /// keeps the file id in the entity. Saving per row lets later rows with a repeated name see
        /// the earlier one.
        /// </summary>
        private void ImportInsertToBU_FachASV()
        {
            try
            {
                if (m_dsFach.Tables.Count > 0)
                {
                    using (var context = new ModelDBInventory())
                    {
                        foreach (DataRow drOrt in m_dsFach.Tables[0].Rows)
                        {
                            est_Fach fa = new est_Fach();
                            fa.bezeichnung = drOrt["BEZEICHNUNG"].ToString();
                            int id;
                            int.TryParse(drOrt["id"].ToString(), out id);
                            fa.id = id;
                            string bez = fa.bezeichnung;
                            if (context.BU_Fach.Where(u => u.bezeichnung == bez).FirstOrDefault() == null)
                            {
                                context.BU_Fach.Add(fa);
                                context.SaveChanges();
                            }

                            setProgressBarValue();
                        }

                        context.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }
        }
        /// <summary>
        /// Same as for Fach, matched by name only; a repeated name is stored once.
        /// </summary>
        private void ImportInsertToBU_SchulartASV()
        {
            try
            {
                if (m_dsSchulart.Tables.Count > 0)
                {
                    using (var context = new ModelDBInventory())
                    {
                        foreach (DataRow drOrt in m_dsSchulart.Tables[0].Rows)
                        {
                            est_Schulart fa = new est_Schulart();
                            fa.bezeichnung = drOrt["BEZEICHNUNG"].ToString();
                            string bez = fa.bezeichnung;
                            if (context.BU_Schulart.Where(u => u.bezeichnung == bez).FirstOrDefault() == null)
                            {
                                context.BU_Schulart.Add(fa);
                                context.SaveChanges();
                            }

                            setProgressBarValue();
                        }

                        context.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }
        }
        /// <summary>
        /// Inserts every Jahrgang row without a duplicate check and saves them all at once;
        /// repeated names produce several rows, of which lookups by name return one.
        /// </summary>
        private void ImportInsertToBU_JahrgangASV()
        {
            try
            {
                if (m_dsJahrgang.Tables.Count > 0)
                {
                    using (var context = new ModelDBInventory())
                    {
                        foreach (DataRow drOrt in m_dsJahrgang.Tables[0].Rows)
                        {
                            est_Jahrgang fa = new est_Jahrgang();
                            fa.bezeichnung = drOrt["BEZEICHNUNG"].ToString();

                            context.BU_Jahrgang.Add(fa);

                            setProgressBarValue();
                        }

                        context.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }
        }
        /// <summary>
        /// Inserts every Profil row without a duplicate check and saves them all at once, like the
        /// Jahrgang import.
        /// </summary>
        private void ImportInsertToBU_ProfilASV()
        {
            try
            {
                if (m_dsProfil.Tables.Count > 0)
                {
                    using (var context = new ModelDBInventory())
                    {
                        foreach (DataRow drOrt in m_dsProfil.Tables[0].Rows)
                        {
                            est_Profil fa = new est_Profil();
                            fa.bezeichnung = drOrt["BEZEICHNUNG"].ToString();

                            context.BU_Profil.Add(fa);

                            setProgressBarValue();
                        }

                        context.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Debug(ex);
            }
        }

        #endregion

        /// <summary>
        /// Parses a PersonArt from its name or number, ignoring case. Null, empty or unknown text
        /// throws, so callers rely on their own catch blocks.
        /// </summary>
        private static PersonArt MapPersonArt(string paNum)
        {
            return (PersonArt)Enum.Parse(typeof(PersonArt), paNum, true);
        }

        /// <summary>
        /// Translates an inventory student id into the id from the map file, comparing trimmed
        /// text. An id without a map entry, or any id when the map is empty, comes back unchanged.
        /// Example: a map row with id_inv 1234 and id_asv 987 turns 1234 followed by a space into
        /// 987, while 555 with no row stays 555.
        /// </summary>
        private string GetSchIdASV(string schId)
        {
            if (m_dsbu_sch_map == null) return schId;
            if (m_dsbu_sch_map.Tables.Count == 0) return schId;
            foreach (DataRow drKL in m_dsbu_sch_map.Tables[0].Rows)
            {
                if (drKL["id_inv"].ToString().Trim() == schId.Trim())
                {
                    return drKL["id_asv"].ToString();
                }
            }

            return schId;
        }
        /// <summary>
        /// Same translation for teacher ids with the teacher map; an id with no entry is returned
        /// unchanged.
        /// </summary>
        private string GetLehIdASV(string lehId)
        {
            if (m_dsbu_leh_map.Tables.Count == 0) return lehId;
            foreach (DataRow drKL in m_dsbu_leh_map.Tables[0].Rows)
            {
                if (drKL["id_inv"].ToString().Trim() == lehId.Trim())
                {
                    return drKL["id_asv"].ToString();
                }
            }

            return lehId;
        }
    }
}
