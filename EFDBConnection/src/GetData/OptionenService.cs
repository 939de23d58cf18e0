/*
 * Implements IOptionenService without any storage: every member only writes an error line to the
 * log. GetOptionen always returns null, and both save methods discard their arguments, so no
 * option value is loaded or persisted through this class.
 */
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Reflection;

namespace EFDBConnection.GetData
{
    public class OptionenService : IOptionenService
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static DateTime localDBMinVal = new DateTime(1900, 1, 1);

        public OptionenService()
        {
        }

        public OptionenObj GetOptionen()
        {
            log.Error("OptionenService! Element nicht für SQL use Fehlfunktion möglich!");

            return null;
        }

        public void SaveOptionen(OptionenObj tmp)
        {
            log.Error("OptionenService! Element nicht für SQL use Fehlfunktion möglich!2");
        }

        public void SaveOptionenRNGNr(int Rechnungsnummer)
        {
            log.Error("OptionenService! Element nicht für SQL use Fehlfunktion möglich!3");
        }
    }
}
