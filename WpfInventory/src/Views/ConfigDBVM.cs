using InventoryBibliothek;
using System;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    /// <summary>
    /// View model of the database connection dialog. It holds the copy of the connection settings
    /// that the dialog edits; the main window saves it when the dialog returns true.
    /// </summary>
    public class ConfigDBVM : ObservableObject
    {
        private ConfigurationDatabase _config;
        private bool _isDemoConnection;
        public OptionenObj optionen;

        public event EventHandler CreateNewASVInventDB;

        public ConfigDBVM()
        {
        }

        public override void AnmeldenAnCommands()
        {
        }

        public void SetOptionen(OptionenObj u_optionen)
        {
            this.optionen = u_optionen;
        }

        public ConfigurationDatabase config
        {
            get => _config;
            set
            {
                _config = value;
                RaisePropertyChanged("config");
            }
        }

        /// <summary>
        /// Set by the dialog's Demo button; the main window then uses the demo connection.
        /// </summary>
        public bool isDemoConnection
        {
            get => _isDemoConnection;
            set
            {
                _isDemoConnection = value;
                RaisePropertyChanged("isDemoConnection");
            }
        }
    }
}
