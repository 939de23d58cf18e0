/*
 * View model with no state whose command registration does nothing.
 */
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
   public class AbschreibungVM : ObservableObject
   {
      public AbschreibungVM()
      {}

      public override void AnmeldenAnCommands()
      {}
   }
}
