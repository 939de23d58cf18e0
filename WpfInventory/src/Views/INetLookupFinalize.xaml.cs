/*
 * A dialog window that creates its own INetLookupFinalizeVM and gives it two close callbacks. This
 * lets the view model's Ok and Cancel commands end the dialog with DialogResult true or false.
 */
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for INetLookupFinalize.xaml
    /// </summary>
    public partial class INetLookupFinalize : Window
    {
        public INetLookupFinalize()
        {

            InitializeComponent();
            INetLookupFinalizeVM vm = new INetLookupFinalizeVM();
            vm.CloseActionOk = () =>
            {
                this.DialogResult = true;
                this.Close();
            };
            vm.CloseActionCancel = () =>
            {
                this.DialogResult = false;
                this.Close();
            };
            this.DataContext = vm;
        }
    }
}
