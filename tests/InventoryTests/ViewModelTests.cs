using InventoryBibliothek;
using Unity;
using WpfInventory.Views;
using Xunit;

namespace InventoryTests
{
    public class ViewModelTests
    {
        // Mahnwesen sets the buttons 1-8 and 10, Dokumente only 1-4: after the switch the dunning
        // actions must not stay live in Dokumente.
        [Fact]
        public void AViewTakingTheToolbarStartsFromAnEmptyOne()
        {
            var container = new UnityContainer();
            container.RegisterInstance<Business.IInfoMsgRepository>(new InfoMsgRepository());
            var commands = new CommandsVM(container);

            new MahnwesenVM(commands, null, null, null).AnmeldenAnCommands();
            new DokumenteVM(null, commands, null, null).AnmeldenAnCommands();

            Assert.Equal("Dokument löschen", commands.Buttons[0].Text);
            for (int i = 4; i < 10; i++)
                Assert.Null(commands.Buttons[i].Command);
        }
    }
}
