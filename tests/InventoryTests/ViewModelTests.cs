using InventoryBibliothek;
using Unity;
using WpfInventory.Common.Services;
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

        // The grid clears its selection (binding writes null) once a row has been chosen: the
        // detail window must not fail on it.
        [Fact]
        public void ClearingTheSelectionOfTheSoldCopiesIsAccepted()
        {
            var vm = new BestandExempVerkDetVM(null, null, null);
            var copy = new objBestExempVerk();
            vm.ListExemplare.Add(copy);
            vm.AktuelleAuswahl = copy;

            vm.AktuelleAuswahl = null;

            Assert.Null(vm.AktuelleAuswahl);
            Assert.False(copy.Bezahlt);
        }
    }

    [Collection("CommonServices")]
    public class NeuerOrtVMTests
    {
        readonly CommonServicesDb _db;
        public NeuerOrtVMTests(CommonServicesDb db) { _db = db; }

        // On a database without the type, the type typed into the dialog must enable OK.
        [Fact]
        public void ATypedNewLocationTypeEnablesOk()
        {
            var vm = new NeuerOrtVM(new OrteService(_db.Base));

            vm.LagerArt = "Schrank im Flur";

            Assert.True(vm.OkCommand.CanExecute(null));
        }
    }
}
