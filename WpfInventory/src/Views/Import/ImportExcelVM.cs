/*
 * Holds a list of import entries for a view, starting with two default ImportItem objects, and
 * exposes a command whose callbacks are ExecuteCommand and canExecuteCommand. ImportItem is a
 * plain holder for ValueStatusbar, myIcon and myPath values.
 */
using System.Collections.Generic;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;


namespace WpfInventory.Views.Import
{
    public class ImportExcelVM:ObservableObject
    {
        private List<ImportItem> _ListImports;
        public ImportExcelVM()
        {
            ListImports = new List<ImportItem>();
            ListImports.Add(new ImportItem());
            ListImports.Add(new ImportItem());
        }

        /// <summary>
        /// This override registers nothing.
        /// </summary>
        public override void AnmeldenAnCommands()
        {

        }

        public List<ImportItem> ListImports
        {
            get { return _ListImports; }
            set { _ListImports = value; }
        }
        public ICommand cmdExecuteCommand
        {
            // Each read builds a new RelayCommand, so two reads of the property give two different
            // instances.
            get { return new RelayCommand(ExecuteCommand, canExecuteCommand); }
        }

        private bool canExecuteCommand(object obj)
        {
            // Returns true for any argument, so the command is never blocked.
            return true;
        }

        private void ExecuteCommand(object obj)
        {

        }


    }

    public class ImportItem
    {
        private int _ValueStatusbar;
        private string _myIcon;
        /// <summary>
        /// Each new item starts with this path text, a null myIcon and a ValueStatusbar of zero.
        /// </summary>
        private string _myPath="testc";

        public ImportItem()
        {

        }

        public int ValueStatusbar
        {
            get { return _ValueStatusbar; }
            set { _ValueStatusbar = value; }
        }
        public string myIcon
        {
            get { return _myIcon; }
            set { _myIcon = value; }
        }

        public string myPath
        {
            get { return _myPath; }
            set
            { _myPath = value; }
        }


    }
}
