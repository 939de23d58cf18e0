/*
 * Manages document files kept directly in a Docs folder under b.db.m_USERAppPath: it deletes them,
 * reads them into Dokument objects and copies them to an export folder. Files are chosen by
 * substring matches on their path or name. The two reading methods take a creation date from the
 * third hyphen-separated part of the path. A failure on one file is logged at debug level through
 * the static log4net logger and that file is skipped, so callers get whatever could be read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using Entities;
using InterfacesService;
using InvClient;
using static InventoryBibliothek.helpers;
using InventoryBibliothek;
using log4net;
using Business;

namespace WpfInventory.Common.Services
{
    public class DokumentenService : IDokumentenService
    {
        private readonly BaseDBData b;
        private readonly IInfoMsgRepository _imr;

        public DokumentenService(BaseDBData u_base, IInfoMsgRepository imr)
        {
            b = u_base;
            _imr = imr;

        }

        /// <summary>
        /// Deletes every file at the top level of Docs, since GetFiles without a search option does
        /// not descend into subfolders; dokart plays no part. A missing Docs folder makes GetFiles
        /// throw, and nothing here catches it.
        /// </summary>
        public void DeleteAllDokuments(string dokart)
        {

            string[] files = System.IO.Directory.GetFiles(b.db.m_USERAppPath + "\\Docs");

            foreach (var f in files)
            {
                System.IO.File.Delete(f);
            }

        }
        /// <summary>
        /// Deletes the files in Docs whose name holds personId; dokart and art do not narrow the
        /// deletion.
        /// </summary>
        public void DeleteAllDokuments(string dokart, string personId, EFEntities.PersonArt art)
        {

            string[] files = System.IO.Directory.GetFiles(b.db.m_USERAppPath + "\\Docs");

            // Only the file name is matched, not the folder part of the path, and it is a plain
            // substring test, so any file whose name contains personId anywhere is deleted.
            foreach (var f in files.Where(d => Path.GetFileName(d).Contains(personId)))
            {
                System.IO.File.Delete(f);
            }
        }

        public bool DeleteSingleDokuments(Dokument dok)
        {
            return false;
        }


        /// <summary>
        /// Selects files whose full path contains the person's Name, Vorname and Id all at once.
        /// The outer catch covers a failure to list the folder, for example a missing Docs
        /// directory, and then an empty list is returned.
        /// </summary>
        public List<Dokument> GetDokumentePerson(Person p)
        {
            List<Dokument> list = new List<Dokument>();
            try
            {

                string[] files = System.IO.Directory.GetFiles(b.db.m_USERAppPath + "\\Docs");

                foreach (var f in files)
                {
                    if (f.Contains(p.Name) && f.Contains(p.Vorname) && f.Contains(p.Id))
                    {

                        try
                        {
                            // Example: a path ending in Docs\Name-Vorname-637000000000000000.pdf
                            // splits into three parts, and the third part without ".pdf" is read
                            // as DateTime ticks. A tick count outside DateTime's range throws, and
                            // the inner catch then drops the whole file.
                            var splitted = f.Split('-');
                            var dokument = new Dokument();
                            dokument.dokart = "Ausdruck";
                            if (splitted.Length > 2)
                            {
                                long result = 0;
                                // If the part is not a number, datumanlage keeps its default and
                                // the document is still added.
                                if (long.TryParse(splitted[2].Replace(".pdf", ""), out result))
                                {
                                    var d = new DateTime(result);
                                    dokument.datumanlage = d;
                                }
                            }
                            dokument.personart = p.personArt;
                            dokument.personid = p.Id;
                            // beschreibung receives the full path, not just the file name.
                            dokument.beschreibung = f;
                            // The whole file is read into memory; a read failure loses only this
                            // file, through the inner catch.
                            dokument.dokument = File.ReadAllBytes(f);
                            list.Add(dokument);
                        }
                        catch (Exception errs)
                        {
                            log.Debug("#fs1dgzue", errs);
                        }
                    }
                }
                return list;

            }
            catch (Exception err)
            {
                log.Debug("#fsdgzue", err);
            }

            return list;

        }

        /// <summary>
        /// Reads files the same way as GetDokumentePerson, but selects on one key substring of the
        /// full path and leaves personart and personid unset.
        /// </summary>
        public List<Dokument> GetAllgemeineDokumente(string key)
        {
            List<Dokument> list = new List<Dokument>();
            try
            {

                string[] files = System.IO.Directory.GetFiles(b.db.m_USERAppPath + "\\Docs");

                foreach (var f in files)
                {
                    if (f.Contains(key))
                    {
                        try
                        {
                            var splitted = f.Split('-');
                            var dokument = new Dokument();
                            dokument.dokart = "Ausdruck";
                            if (splitted.Length > 2)
                            {
                                long result = 0;
                                if (long.TryParse(splitted[2].Replace(".pdf", ""), out result))
                                {
                                    var d = new DateTime(result);
                                    dokument.datumanlage = d;
                                }
                            }

                            dokument.beschreibung = f;
                            dokument.dokument = File.ReadAllBytes(f);
                            list.Add(dokument);
                        }
                        catch (Exception errs)
                        {
                            log.Debug("#fs1dgzue", errs);
                        }
                    }
                }
                    return list;

            }
            catch (Exception err)
            {
                log.Debug("#fsdddgzue", err);
            }

            return list;

        }
        public bool SaveDokumentPerson(Dokument neuesDokument)
        {
            return false;
        }

        /// <summary>
        /// Explicit interface implementation, so it can only be called through IDokumentenService.
        /// It copies every file in Docs into exportpath, overwriting files of the same name; dokart
        /// is not used.
        /// </summary>
        bool IDokumentenService.ExportAllDokuments(string exportpath, string dokart)
        {
            try
            {
                string[] files = System.IO.Directory.GetFiles(b.db.m_USERAppPath + "\\Docs");

                foreach (var f in files)
                {
                    // The text after the last backslash is the bare file name. If exportpath does
                    // not exist, Copy throws and the method returns false.
                    var splitted = f.Split('\\');
                    var name = splitted[splitted.Length - 1];
                    System.IO.File.Copy(f, System.IO.Path.Combine(exportpath, name), true);
                }
            }
            catch (Exception e)
            {
                log.Debug("#fsdg3zue", e);
                // Returns false when the copy failed part way; earlier files remain copied.
                return false;
            }
            return true;

        }


        /// <summary>
        /// One logger shared by all instances, named after the declaring type.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

    }
}
