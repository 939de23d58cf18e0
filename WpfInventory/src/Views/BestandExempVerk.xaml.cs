using ExtendedGrid.ExtendedGridControl;
using System;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Entities;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für BestandExempVerk.xaml
    /// </summary>
    public partial class BestandExempVerk : UserControl
    {
        /// <summary>
        /// Overview of sold copies per pupil; payment can be marked in the grid or in the detail
        /// window.
        /// </summary>
        private static readonly log4net.ILog log =
            log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Raised with the first copy of the chosen row as sender, so listeners can show that
        /// pupil.
        /// </summary>
        public event EventHandler SendSelectPerson;

        private BestandExempVerkDet DetailsView;
        public BestandExempVerk()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F1)
            {
                BestandVerkaufteExemplareVM parent = this.DataContext as BestandVerkaufteExemplareVM;
                parent._commands.HilfeRequestCalled("BestandExemplareVerkauft");
            }
        }

        private void GridAusgemustert_LayoutUpdated(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// detaillierte Ansicht des Exemplard des Lernmittel 
        /// </summary>
        private void GridAusgemustert_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SendSelectPerson is raised only when the row has at least one copy.
            this.Cursor = Cursors.Arrow;
            ExtendedDataGrid dataGrid = sender as ExtendedDataGrid;
            Entities.LernmittelKlaSch selectedLernmittel = dataGrid.SelectedItem as Entities.LernmittelKlaSch;
            if (SendSelectPerson != null && selectedLernmittel != null && selectedLernmittel.Exemplare !=null && selectedLernmittel.Exemplare.Count > 0)
                SendSelectPerson(selectedLernmittel.Exemplare[0], new EventArgs());
        }

        private void GridAusgemustert_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            this.Cursor = Cursors.Arrow;
        }
        //
        //  Um eine detaillierter Aufstellung der bezahlten Exemplare pro Lernmittel zu sehen
        //
        private void TextBlock_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                //
                //  Aktuelles LernmittelKlaSch - eigentlich gibt vom SelectedItem aber das ist für die Gesamtauswahl null.
                //
                BestandExempVerkVM masterview = (BestandExempVerkVM)DataContext;
                // Uses the view model selection because the grid's SelectedItem is null for the
                // total selection; a null selection throws below and only gets logged.
                Entities.LernmittelKlaSch AktuelleAuswahl = masterview.AktuelleAuswahl;
                //
                //  Exemplare aufbauen! Das kann eigentlich nur die Exemplare pro Einzelposition bereitstellen, also
                //  in der Schule gibt es innerhalb des Lernmittel verschiedene Exemplare, aber die kann man hier nicht
                //  anzeigen, da diese Ausssagen für andere Schulen gedacht sind.
                //
                BestandExempVerkDetVM virtexemplar = new BestandExempVerkDetVM(masterview._lernmittelService, masterview._logbuchService, masterview._mahnService);
                DetailsView = new BestandExempVerkDet();
                virtexemplar.MasterData = AktuelleAuswahl;
                foreach (Entities.Exemplar exemps in AktuelleAuswahl.Exemplare)
                {
                    objBestExempVerk obExempVd = new objBestExempVerk
                    {
                        Bezahlt = exemps.Bezahlt,
                        Preis = exemps.AktuellerPreis,
                        Titel = exemps.Titel,
                        BezahltDatum = exemps.BezahltDatum,
                        Verkaufsdatum = exemps.AusleihDatum,
                        IdExemplar = exemps.IdExemplar
                    };
                    // A missing payment date or one in the year 1900 counts as unpaid, whatever
                    // the stored flag says.
                    if (exemps.BezahltDatum == null || exemps.BezahltDatum.Value.Year == 1900)
                    {
                        obExempVd.BezahltDatum = null;
                        obExempVd.Bezahlt = false;
                    }
                    else
                        obExempVd.Bezahlt = true;

                    virtexemplar.ListExemplare.Add(obExempVd);
                }
                // Example: one copy gives "1 Element zur Auswahl.", three give "3 Elemente zur
                // Auswahl.".
                if (virtexemplar.ListExemplare.Count == 1)
                    virtexemplar.AnzExemplare = virtexemplar.ListExemplare.Count.ToString() + " Element zur Auswahl.";
                else
                    virtexemplar.AnzExemplare = virtexemplar.ListExemplare.Count.ToString() + " Elemente zur Auswahl.";

                DetailsView.DataContext = virtexemplar;
                //
                //  Damit die Ansicht später aktualisiert werden kann. Aber eher nicht wegen der Selektion.
                //
                BestandExempVerkVM parentThis = this.DataContext as BestandExempVerkVM;
                // The detail window needs the master view to print reminders.
                DetailsView._Masterview = parentThis;

                // Only a true result reloads the person and asks listeners to show the pupil
                // again.
                if (DetailsView.ShowDialog().Value)
                {
                    //
                    // aus dem Detailview zurück gekommen
                    //
                    masterview.ExecAktualisierenPerson();
                    //
                    // hier dazu auffordern die Daten dann zu aktualisieren
                    //
                    if (SendSelectPerson != null && AktuelleAuswahl != null && AktuelleAuswahl.Exemplare != null && AktuelleAuswahl.Exemplare.Count > 0)
                        SendSelectPerson(AktuelleAuswahl.Exemplare[0], new EventArgs());
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }
        private void GridAusgemustert_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// A click in the grid updates the paid flag of the current row and the flashing state of
        /// the shared commands.
        /// </summary>
        private void GridAusgemustert_MouseDown(object sender, MouseButtonEventArgs e)
        {
            //
            //
            //  Direkt aus der Gridansicht kann das Exemplar als bezahlt markiert werden.
            //
            //
            BestandExempVerkVM masterview = (BestandExempVerkVM)DataContext;
            Entities.LernmittelKlaSch AktuelleAuswahl = masterview.AktuelleAuswahl;
            Entities.LernmittelKlaSch sendetLernmittel =
            ((ExtendedDataGrid)sender).SelectedItem as Entities.LernmittelKlaSch;
            if (AktuelleAuswahl != null)
            {
                //
                //  Details
                //
                if (DetailsView != null)
                {
                    BestandExempVerkDetVM virtexemplar = (BestandExempVerkDetVM)DetailsView.DataContext;
                    //
                    //  Wenn bezahlt wurde, soll auch der entsprechende Eintrag in der Datenbank durchgeführt werden.
                    //
                    if (DetailsView.IdidSomething)
                    {
                        // The row is set paid only if the detail window saved payments and it
                        // still belongs to the same pupil.
                        if (AktuelleAuswahl.PersonName == virtexemplar.MasterData.PersonName &&
                            AktuelleAuswahl.PersonVorname == virtexemplar.MasterData.PersonVorname)
                            AktuelleAuswahl.Bezahlt = true;
                    }
                    else if (AktuelleAuswahl == virtexemplar.MasterData)
                    {
                        // Without saved payments only the row whose details were opened is reset
                        // to unpaid.
                        AktuelleAuswahl.Bezahlt = false;
                        AktuelleAuswahl.BezahltDatum = null;

                    }
                }
                else if (sendetLernmittel != null)
                {
                    // Without a detail window the click toggles paid from the grid's selected row;
                    // a click with no selected row changes nothing.
                    AktuelleAuswahl.Bezahlt = !sendetLernmittel.Bezahlt;
                }
                //
                //  Populatoren nicht vergessen!!
                //
                DetailsView = null;
            }

            // Both commands flash while at least one row is marked paid.
            if (masterview.listLernmittel.Where(s => s.Bezahlt == true).Any())
            {
                masterview._commands.IsFlashing2 = true;
                masterview._commands.IsFlashing3 = true;
            }
            else
            {
                masterview._commands.IsFlashing2 = false;
                masterview._commands.IsFlashing3 = false;
            }
        }
    }
}
