/*
 * Loads and stores the option record in the BU_Optionen table through ModelDBInventory, converting
 * between rows and OptionenObj with Mapping. GetOptionen must run before SaveOptionen, because it
 * sets the shared _alreadyInitialised flag and SaveOptionen does nothing while that flag is false.
 * Saving replaces all stored option rows with the single mapped one inside a transaction.
 * SaveOptionenRNGNr writes the given number into the mwRechnungsnummerLfdNr column of every
 * existing row and does not check the flag. Errors are logged with log4net and not passed on,
 * except one thrown while mapping in SaveOptionen.
 */
using Entities;
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace EFDBConnection.GetData
{
    public class OptionenServiceEF : IOptionenService
    {
        /// <summary>
        /// Set by GetOptionen and cleared only when that read throws; SaveOptionen writes only
        /// while it is true.
        /// </summary>
        private bool _alreadyInitialised = false;
        private static log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static DateTime localDBMinVal = new DateTime(1900, 1, 1);

        public OptionenServiceEF()
        {
        }

        public OptionenObj GetOptionen()
        {
            try
            {
                // Set before the read, so it stays true when the table is empty and the method
                // returns null; only an exception below clears it again.
                _alreadyInitialised = true;

                using (var context = new ModelDBInventory())
                {
                    List<est_Optionen> objList;

                    objList = context.BU_Optionen.ToList();

                    if (objList != null)
                    {
                        if (objList.Count > 0)
                        {
                            log.Info("Optionen aus DB");

                            // With several rows the last one in the list is mapped, e.g. three
                            // rows give objList[2].
                            return Mapping.MapOptionen(objList[objList.Count - 1]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _alreadyInitialised = false;

                log.Error(ex);
            }

            return null;
        }

        public void SaveOptionen(InventoryBibliothek.OptionenObj tmp)
        {
            if (_alreadyInitialised)
            {
                // Mapping runs outside the try, so an exception thrown here reaches the caller
                // instead of being logged.
                var estOBJ = Mapping.MapOptionen(tmp);
                try
                {
                    // myConnection is a static connection string; when it is null or empty no
                    // context is opened and only an error is logged.
                    if (!string.IsNullOrEmpty(ModelDBInventory.myConnection))
                    {
                        using (var context = new ModelDBInventory())
                        {
                            if (estOBJ != null)
                            {
                                // Delete and insert are saved separately, each with its own catch,
                                // but in one transaction that is committed only after the insert
                                // has been saved. A failed save leaves the stored options in place.
                                using (var transaction = context.Database.BeginTransaction())
                                {
                                    try
                                    {               
                                        // Removes every existing row, so after the insert the
                                        // table holds just the new one, which is the row
                                        // GetOptionen then reads back.
                                        context.BU_Optionen.RemoveRange(context.BU_Optionen);
                                        context.SaveChanges();
                                    }
                                    catch (Exception ex) 
                                    {
                                        log.Error(ex);
                                    }

                                    try
                                    {
                                        context.BU_Optionen.Add(estOBJ);
                                        context.SaveChanges();
                                        transaction.Commit();
                                    }
                                    catch (Exception ex)
                                    {
                                        log.Error(ex);
                                    }
                                }
                            }
                            else
                            {
                                log.Error("OptionenService! no estOBJ 2");
                            }
                        }
                    }
                    else
                    {
                        log.Error("OptionenService! no Connection 2");
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
            }
        }

        public void SaveOptionenRNGNr(int Rechnungsnummer)
        {
            try
            {
                if (!string.IsNullOrEmpty(ModelDBInventory.myConnection))
                {
                    using (var context = new ModelDBInventory())
                    {
                        try
                        {
                            // Every row receives the same number; with an empty table the loop
                            // does nothing and SaveChanges has nothing to write.
                            var objList = context.BU_Optionen.ToList();
                            foreach (var item in objList)
                            {
                                item.mwRechnungsnummerLfdNr = Rechnungsnummer;
                            }

                            // Unlike SaveOptionen this needs no prior GetOptionen call.
                            context.SaveChanges();
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                    }
                }
                else
                {
                    log.Error("OptionenService! no Connection");
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

    }
}
