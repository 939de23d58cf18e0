/*
 * Backs a list of stored database backups from which one version can be picked, deleted or
 * confirmed. SetData fills Datalist. Selecting an entry parses its leading version number into
 * SelectedVersion, and both commands stay disabled while that number is 0 or below. Deleting
 * removes the version through the import service and then reloads the list from it.
 */
using EFDBConnection;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    public class DatensichDBVM : ObservableObject
    {
        private readonly IImportService serviceImport;



        List<string> datalist;
        private string datalistitem;
        public DatensichDBVM(IImportService iis)
        {
            serviceImport = iis;

        }
        public override void AnmeldenAnCommands()
        {

        }


        public void SetData(List<string> datalist)
        {
            Datalist = datalist;
        }

        public List<string> Datalist
        {
            get
            {
                return datalist;
            }
            set
            {
                datalist = value;
                this.RaisePropertyChanged("Datalist");
            }
        }

        public string Datalistitem
        {
            get
            {
                return datalistitem;
            }
            set
            {
                datalistitem = value;
                RaisePropertyChanged("Datalistitem");
                if (!string.IsNullOrEmpty(datalistitem))
                {
                    // Expects entries shaped "Version: <n> | ...". For "Version: 12 | ...", the
                    // split gives "Version: 12 ", dropping the prefix and trimming leaves "12",
                    // and the result is 12. Int32.Parse throws if that part is not a number.
                    string versionText = datalistitem.Split('|')[0].Replace("Version:", "").Trim();
                    SelectedVersion = Int32.Parse(versionText);

                }
            }
        }
        /// <summary>
        /// A public field, not a property, so it raises no change notification. It starts at 0, so
        /// nothing can be deleted or confirmed before a selection.
        /// </summary>
        public int SelectedVersion;

        public ICommand DeleteCommand
        {
            get
            {
                // Each get builds a new RelayCommand, and all of them share canok.
                return new RelayCommand(DeleteItem, canok);
            }
        }

        private void DeleteItem(object obj)
        {
            if (SelectedVersion > 0)
            {
                // The local removal is followed by a full reload, so Datalist ends up as whatever
                // GetAllDatasavesFromDB returns.
                Datalist.Remove(Datalistitem);
                serviceImport.DeleteBestandsdatensicherung(SelectedVersion);
                Datalist = serviceImport.GetAllDatasavesFromDB();
            }
        }
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(ok, canok);
            }
        }

        private bool canok(object obj)
        {
            if (SelectedVersion > 0)
            {
                return true;
            }
            return false;
        }

        private void ok(object obj)
        {
        }
    }
}
