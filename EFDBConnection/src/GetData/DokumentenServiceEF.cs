/*
 * Reads, writes and deletes rows of the BU_Dokumente table, and exports their byte content to
 * files. Each public method opens its own ModelDBInventory context in a using block, runs one
 * query or change and disposes it, so no entity state is shared between calls. Every method
 * catches exceptions and writes them to the log4net logger. Callers then get false, an empty or
 * partly filled list, or for the void delete nothing at all. Documents pass between the database
 * and callers as Entities.Dokument, converted both ways by Mapping.MapDokument.
 */
using InterfacesService;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace EFDBConnection.GetData
{
    public class DokumentenServiceEF : IDokumentenService
    {
        /// <summary>
        /// One logger for the class, named after the declaring type and shared by all instances.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// The dokart argument is compared with the fileending column, so it picks documents by
        /// file ending. Every match is written as a file into exportpath. Returns true also when
        /// nothing matched, and false only after an exception was logged; files written before that
        /// exception stay on disk.
        /// </summary>
        public bool ExportAllDokuments(string exportpath, string dokart)
        {
            try
            {
                using (var mdbinv = new ModelDBInventory())
                {
                  
                    // ToList runs the query once and loads the byte contents before any file is
                    // written.
                    var dokuments = mdbinv.BU_Dokumente.Where(s => s.fileending == dokart).ToList();
                    if (dokuments.Count > 0)
                    {
                        // Tracks the names written in this run, ignoring case, so names that
                        // differ only in case still get a running number.
                        var usedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                        foreach (var item in dokuments)
                        {
                           
                            // The file name is built from the creation date, description, dokart
                            // and ending; documents with the same name get a running number.
                            // The date format follows the current culture
                            // and may contain separators that are invalid in a path.
                            string baseName = item.datumanlage.ToShortDateString() + " " + item.beschreibung + item.dokart;
                            string fileName = baseName + "." + item.fileending;
                            // Add returns false for a name already used, which moves on to the
                            // next number. For example, with base name B and ending pdf, three
                            // equal documents become "B.pdf", "B (2).pdf" and "B (3).pdf".
                            for (int n = 2; !usedNames.Add(fileName); n++)
                            {
                                fileName = baseName + " (" + n + ")." + item.fileending;
                            }
                            // File.WriteAllBytes overwrites a file of the same name already in the
                            // folder; only names from this run are numbered.
                            File.WriteAllBytes(Path.Combine(exportpath, fileName), item.dokument);

                        }
                    }

                    return true;
                }

            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Deletes all rows whose fileending equals dokart and whose person id and person kind
        /// match, in one SaveChanges. Errors are only logged, so the caller cannot tell whether
        /// anything was removed.
        /// </summary>
        public void DeleteAllDokuments(string dokart, string personId, EFEntities.PersonArt art)
        {
            try
            {
                using (var mdbinv = new ModelDBInventory())
                {
                    var dokuments = mdbinv.BU_Dokumente.Where(s => s.fileending == dokart && s.personid == personId && s.personart == art).ToList();
                    // With no matches, SaveChanges is skipped.
                    if (dokuments.Count > 0)
                    {
                        mdbinv.BU_Dokumente.RemoveRange(dokuments);
                        mdbinv.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Returns the person's documents mapped to Entities.Dokument, newest datumanlage first.
        /// With no match, or when p is null and reading p.Id throws inside the try, the result is
        /// an empty list.
        /// </summary>
        public List<Entities.Dokument> GetDokumentePerson(Entities.Person p)
        {
            List<Entities.Dokument> dokListe = new List<Entities.Dokument>();
            try
            {
                // The id and kind are copied into locals, which the query lambda captures.
                string personId = p.Id;
                var art = p.personArt;
                using (var mdbinv = new ModelDBInventory())
                {
                    var dokuments = mdbinv.BU_Dokumente.Where(s => s.personid == personId && s.personart == art).OrderByDescending(s => s.datumanlage).ToList();
                    if (dokuments.Count > 0)
                    {

                        foreach (var item in dokuments)
                        {
                            dokListe.Add(Mapping.MapDokument(item));                            
                            
                        }
                       
                        return dokListe;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return dokListe;
        }

        /// <summary>
        /// Returns every document of person kind Allgemein, newest first. The key argument does not
        /// take part in the query.
        /// </summary>
        public List<Entities.Dokument> GetAllgemeineDokumente(string key)
        {
            List<Entities.Dokument> dokListe = new List<Entities.Dokument>();
            try
            {
 
                using (var mdbinv = new ModelDBInventory())
                {
                    
                    var dokuments = mdbinv.BU_Dokumente.Where(s => s.personart == EFEntities.PersonArt.Allgemein).OrderByDescending(s => s.datumanlage).ToList();
                    if (dokuments.Count > 0)
                    {

                        foreach (var item in dokuments)
                        {
                            // These changes only touch the tracked entities before mapping. The
                            // method never calls SaveChanges, so the database rows stay as they
                            // are. Each returned document carries an empty person id and the
                            // description "Allg. Liste".
                            item.personart = EFEntities.PersonArt.Allgemein;
                            item.personid = "";
                            item.beschreibung = "Allg. Liste";
                            dokListe.Add(Mapping.MapDokument(item));



                        }
                       
                        
                        return dokListe;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return dokListe;
        }

        /// <summary>
        /// Maps the new document to a database entity and saves it at once. Returns true after a
        /// successful save, and false after a logged failure such as a database error.
        /// </summary>
        public bool SaveDokumentPerson(Entities.Dokument neuesDokument)
        {
            try
            {
                using (var mdbinv = new ModelDBInventory())
                {
                  mdbinv.BU_Dokumente.Add(Mapping.MapDokument(neuesDokument));
                  mdbinv.SaveChanges();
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
        /// Deletes the row with the same id as dok. Returns true also when no row has that id. It
        /// returns false only after a logged exception, for example when dok is null.
        /// </summary>
        public bool DeleteSingleDokuments(Entities.Dokument dok)
        {
            try
            {
                using (var mdbinv = new ModelDBInventory())
                {
                    var dokid = dok.id;
                    var x = mdbinv.BU_Dokumente.Where(s=> s.id == dokid).FirstOrDefault();
                    if (x != null)
                    {
                      mdbinv.BU_Dokumente.Remove(x);
                      mdbinv.SaveChanges();
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }

    }
}
