/*
 * Holds a list of year-group strings and the chosen one for an import dialog, and exposes OK and
 * Cancel commands. OK's can-execute check depends on the selection being set.
 */
using System.Collections.Generic;
using System.Windows.Input;
using WpfInventory;
using WpfInventory.Common;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views.Import
{
    public class SaxSVSImportVM : ObservableObject
    {
        private List<string> jahrgange;
        private string selectedJahrgang;
        public override void AnmeldenAnCommands()
        {
            
        }

        public List<string> Jahrgange
        {
            get { return jahrgange; }
            set { jahrgange = value; }
        }

        public string SelectedJahrgang
        {
            get { return selectedJahrgang; }
            set { selectedJahrgang = value; }
        }

        #region Commands
        /// <summary>
        /// Each read of this property builds a new RelayCommand, pairing StartImport with
        /// canStartImport as its can-execute check.
        /// </summary>
        public ICommand OKCommand
        {
            get
            {
                return new RelayCommand(StartImport, canStartImport);
            }
        }

        /// <summary>
        /// Reads the backing field, so a null or empty selection, such as "", returns false and a
        /// year like "2021" returns true.
        /// </summary>
        private bool canStartImport(object obj)
        {
            return !string.IsNullOrEmpty(selectedJahrgang);
        }

        bool canCancelImport(object obj)
        {
            return true;
        }

        void StartImport(object obj)
        { 

        }

        /// <summary>
        /// Cancel's check always returns true, so it is never blocked by the selection.
        /// </summary>
        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelImport, canCancelImport);
            }
        }

        void CancelImport(object obj)
        {

        }
        #endregion
    }
}
