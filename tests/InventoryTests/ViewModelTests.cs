using System.Collections.ObjectModel;
using System.Reflection;
using Entities;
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

        // After a class is picked in the navigator, the cases of the person shown before must not
        // stay printable (printing raises their stage and prints without a person).
        [Fact]
        public void PickingAClassLeavesNoCaseOfTheEarlierPersonToPrint()
        {
            var container = new UnityContainer();
            container.RegisterInstance<Business.IInfoMsgRepository>(new InfoMsgRepository());
            var commands = new CommandsVM(container);
            var vm = new MahnwesenVM(commands, null, null, null);
            vm.AnmeldenAnCommands();
            vm.GridListVorgang = new ObservableCollection<MahnwesenObj> { new MahnwesenObj { Bearbeiten = true } };

            typeof(MahnwesenVM).GetMethod("SetSelectedKlasse", BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(vm, new object[] { null });

            Assert.Equal("Mahnbescheid drucken", commands.Buttons[5].Text);
            Assert.False(commands.Buttons[5].Command.CanExecute(null));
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
