/*
 * A view model holding one bitmap for binding. Setting picture raises a change notification for
 * that name, and AnmeldenAnCommands does nothing.
 */
using WpfInventory.Common.Infrastructure;
using System.Windows.Media.Imaging;

namespace WpfInventory.Views
{
    public class DrucklistenEinzelviewVM : ObservableObject
    {
        public override void AnmeldenAnCommands()
        {

        }
        BitmapImage _picture;
        public BitmapImage picture { get { return _picture; } set { _picture = value; RaisePropertyChanged("picture"); } }


    }
}
