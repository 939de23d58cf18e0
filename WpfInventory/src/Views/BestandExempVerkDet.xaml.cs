/*
 * Modal detail dialog for one person's sold copies: before showing it, the caller sets a
 * BestandExempVerkDetVM as DataContext and sets _Masterview. Grid clicks toggle Bezahlt and set or
 * clear BezahltDatum in memory only. The save button writes each paid copy, closes its dunning
 * case and logs it, then sets IdidSomething and closes with DialogResult true. Afterwards the
 * caller reads IdidSomething to decide how to update its own row.
 */
using ExtendedGrid.ExtendedGridControl;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für BestandExempVerkDet.xaml
    /// </summary>

    public partial class BestandExempVerkDet : Window
    {
        public BestandExempVerkVM _Masterview;
        /// <summary>
        /// Row index seen at the previous preview click; it starts at 0 and is compared against to
        /// detect a repeated click.
        /// </summary>
        private int lastSelectedIndex;
        /// <summary>
        /// Set true once any copy is saved; the close button resets it.
        /// </summary>
        public bool IdidSomething;
        public BestandExempVerkDet()
        {
            InitializeComponent();
        }
        /// <summary>
        /// A second click on the same row, beyond the first, toggles the clicked copy.
        /// </summary>
        private void DataGrid_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            int index = ((DataGrid)sender).SelectedIndex;
            // Row 0 and no selection (-1) are excluded here; row 0 is handled by
            // GridAusgemustert_MouseDown.
            if (index == lastSelectedIndex && index > 0)
            {
                // SelectedIndex counts rows as shown (a sorted column reorders them), so the clicked
                // copy is the grid's selected item.
                objBestExempVerk exemplar = ((DataGrid)sender).SelectedItem as objBestExempVerk;
                if (exemplar != null)
                {
                    exemplar.Bezahlt = !exemplar.Bezahlt;

                    // The date tracks the flag: paying stamps the current time, and unpaying
                    // clears it.
                    if (exemplar.Bezahlt)
                        exemplar.BezahltDatum = DateTime.Now;
                    else
                        exemplar.BezahltDatum = null;
                }
            }
            lastSelectedIndex = index;
        }
        private void GridAusgemustert_MouseDown(object sender, MouseButtonEventArgs e)
        {
            int index = ((DataGrid)sender).SelectedIndex;
            // Only the first row toggles, and it acts on the view model's AktuelleAuswahl instead
            // of the row item.
            if(index == 0)
            {
                BestandExempVerkDetVM vm = (BestandExempVerkDetVM)this.DataContext;
                if (vm != null && vm.AktuelleAuswahl != null)
                {
                    vm.AktuelleAuswahl.Bezahlt = !vm.AktuelleAuswahl.Bezahlt;
                    if (vm.AktuelleAuswahl?.Bezahlt ?? false)
                        vm.AktuelleAuswahl.BezahltDatum = DateTime.Now;
                    else
                        vm.AktuelleAuswahl.BezahltDatum = null;
                }

                // Keeps the preview handler's repeat detection in step after a first-row click.
                lastSelectedIndex = index;
            }
        }
        private void ButtonMahn_Click(object sender, RoutedEventArgs e)
        {
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            //
            //  Alle im Grid bekannten Exemplare, ggf. Bezahltdatum setzen, falls bereits bezahlt(aus Zeitgründen)...
            //
            try
            {
                BestandExempVerkDetVM virtexemplardet = (BestandExempVerkDetVM)this.DataContext;
                if (virtexemplardet.ListExemplare != null)
                {
                    foreach (objBestExempVerk exemps in virtexemplardet.ListExemplare)
                    {
                        // Every listed copy is fetched again by id, but only rows marked paid are
                        // written back.
                        var exemplar = virtexemplardet._lernmittelService.GetExemplarById(exemps.IdExemplar);
                        if (exemps.Bezahlt)
                        {
                            // The stored date is the save time, not the BezahltDatum shown in the
                            // row.
                            exemplar.BezahltDatum = DateTime.Now;
                            exemplar.personname = virtexemplardet.MasterData.PersonName;
                            exemplar.personnamev = virtexemplardet.MasterData.PersonVorname;
                            virtexemplardet._lernmittelService.UpdateExemplar(exemplar);
                            //
                            //  Mahnvorgang trotzdem schließen, sonst bleibt im Lerkmittelbestand eine offene Mahnung.
                            //
                            virtexemplardet._mahnService.CloseVorgangSimple(exemplar.IdExemplar);
                            //
                            //  Logbucheintrag
                            //
                            virtexemplardet._logbuchService.WriteLogMessage(exemplar, EFEntities.VorgangVergabe.BezahltBestandseintrag);
                            // Set for each saved copy, so it stays true if a later copy throws.
                            IdidSomething = true;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                WpfInventory.Common.Infrastructure.ObservableObject.log.Error(ex);
                // Copies saved before the exception stay saved; setting DialogResult also closes
                // the window.
                this.DialogResult = false;
                return;
            }


            // Ends with true only when every copy was saved, so the caller reloads.
            this.DialogResult = true;
        }
        private void Button_Click_Beenden(object sender, RoutedEventArgs e)
        {
            // Cleared so the caller treats the dialog as having saved nothing.
            IdidSomething = false;
            this.DialogResult = false;
        }
        private void Button_Click_Drucken(object sender, RoutedEventArgs e)
        {
            // Needs _Masterview, which the caller sets before showing the dialog.
            _Masterview.ExecMahnungDrucken();
        }
    }
}
