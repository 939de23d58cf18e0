/*
 * View model for the justification dialog: it holds the entered text for binding and, when
 * registered, resets the shared command bar.
 */
using System.Windows;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
   public class AusgemustertBemerkungVM : ObservableObject
   {
      private readonly CommandsVM _commands;
      private string _textBegruendung;

      public AusgemustertBemerkungVM(CommandsVM u_commands)
      {
         _commands = u_commands;
      }

      public override void AnmeldenAnCommands()
      {
         // Clears the shared context menu, then gives each of the nine buttons null for its first
         // three arguments, an empty label and false.
         _commands.CleanupContextMenue();

         _commands.InitButton1(null, null, null, "", false); 
         _commands.InitButton2(null, null, null, "", false);
         _commands.InitButton3(null, null, null, "", false);
         _commands.InitButton4(null, null, null, "", false); 
         _commands.InitButton5(null, null, null, "", false); 
         _commands.InitButton6(null, null, null, "", false);
         _commands.InitButton7(null, null, null, "", false);
         _commands.InitButton8(null, null, null, "", false);
         _commands.InitButton9(null, null, null, "", false);
      }

      public string TextBegruendung
      {
         get { return _textBegruendung; }
         set
         {
            _textBegruendung = value;
            // Raises the change so a bound view also shows text set from code.
            RaisePropertyChanged("TextBegruendung");
         }
      }

      public void HilfeRequestCalled(string cmd)
      {
      }
   }
}
