/*
 * Passes both constructor arguments unchanged to WpfInventory.Common.Services.DataService and adds
 * no members of its own.
 */
using EFEntities;
using Entities;
using InterfacesService;
using log4net;
using MimeKit;

namespace EFDBConnection.GetData
{
    public class DataServiceSchildMix : WpfInventory.Common.Services.DataService
    {
        public DataServiceSchildMix(WpfInventory.Common.Services.BaseDBData u_base, IOrteService u_os) :base(u_base,u_os)
        {
            
        }
    }
}
