/*
 * Implements ILogOnService without reaching any data source: each list query hands back a new
 * empty list, GetRoutedConnection yields null, and both save methods report false, whatever
 * arguments are passed.
 */
using System.Collections.Generic;
using Business;
using InventoryBibliothek;
using EFEntities;
using InventoryDBLib;
using Entities;
using WpfInventory.Common;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class LogOnService : ILogOnService
    {
        public List<UsersMandanten> GetAktivUsers()
        {
            return new List<UsersMandanten>();
        }

        public List<UsersMandanten> GetAllUsers()
        {
            return new List<UsersMandanten>();
        }

        public List<Entities.Mandanten> GetMandantenData(string connection)
        {
            return new List<Entities.Mandanten>();
        }

        /// <summary>
        /// Callers must handle a null connection here; the given ConfigurationDatabase and school
        /// list are neither read nor changed.
        /// </summary>
        public ConfigurationDatabase GetRoutedConnection(ConfigurationDatabase cd, List<Schule> routedSchulen)
        {
            return null;
        }
        /// <summary>
        /// The user argument is not consulted, so the result is empty for every user, null
        /// included.
        /// </summary>
        public List<Schule> GetRoutedSchulen(UsersMandanten user)
        {
            return new List<Schule>();
        }

        public List<Schule> GetSchulen()
        {
            return new List<Schule>();
        }

        public bool SaveUpdateDestination(Schule um)
        {
            return false;
        }

        public bool SaveUpdateUser(UsersMandanten um)
        {
            return false;
        }
    }
}
