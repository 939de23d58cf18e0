/*
 * Code-behind for a grid of sold learning materials whose DataContext is cast to
 * BestandVerkaufteExemplareVM. The main button stamps a payment date onto sold exemplars, F1
 * passes a help request to the shared commands, and the grid handlers reset the cursor or log
 * errors.
 */
using EFEntities;
using Entities;
using InventoryBibliothek;
using log4net;
using Npgsql;
using NpgsqlTypes;
using System;
using System.Collections.Generic;
using System.Reflection;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Common.Services;


namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für MahnVerkauftLM.xaml
    /// </summary>
    public partial class MahnVerkauftLM : UserControl
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public MahnVerkauftLM()
        {
            InitializeComponent();
        }

        /// <summary>
        /// For each entry marked paid, loads all exemplars of the borrower named by the entry's
        /// first exemplar, so every such entry needs at least one exemplar. Only sold exemplars
        /// dated no later than one day after 01.01.1900 get the current time and are saved. For
        /// example, 02.01.1900 is stamped and 03.01.1900 is kept.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            e.Handled = true;

            BestandVerkaufteExemplareVM VM = (BestandVerkaufteExemplareVM)DataContext;
            if (VM.listLernmittel != null)
            {
                foreach (LernmittelKlaSch _lm in VM.listLernmittel)
                {
                    if (_lm.Bezahlt == true)
                    {
                        DateTime merker = DateTime.Parse("01.01.1900");
                        List<Exemplar> exemplare = VM._lernmittelService.GetExemplarePerson(_lm.Exemplare[0].IdLeihnehmer, _lm.Exemplare[0].personArt);
                        foreach (Exemplar _exem in exemplare)
                        {
                            if (_exem.verkauft == true)
                            {
                                if (_exem.BezahltDatum <= merker.AddDays(1))
                                {
                                    _exem.BezahltDatum = DateTime.Now;
                                    VM._lernmittelService.UpdateExemplar(_exem);
                                }
                            }
                        }
                    }
                }
            }
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void Window_KeyUp(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.F1)
            {
                BestandVerkaufteExemplareVM VM = (BestandVerkaufteExemplareVM)DataContext;
                // Passes this view's help key to the shared commands object.
                VM._commands.HilfeRequestCalled("MahnLMVerkauft");
            }
        }

        private void GridAusgemustert_Sorting(object sender, DataGridSortingEventArgs e)
        {

        }

        private void GridAusgemustert_ColumnDisplayIndexChanged(object sender, DataGridColumnEventArgs e)
        {

        }

        /// <summary>
        /// Any exception while reading the DataContext is logged and does not escape the layout
        /// pass.
        /// </summary>
        private void GridAusgemustert_LayoutUpdated(object sender, EventArgs e)
        {
            try
            {
                object VM = DataContext;
            }
            catch (Exception er)
            {
                log.Error(er);
            }
        }

        private void Button_Click_aktualisieren(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Selection and data context changes both set the cursor back to the arrow.
        /// </summary>
        private void GridAusgemustert_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            //hier muss eigentlich nichts drin stehen
            Cursor = Cursors.Arrow;
            return;
        }

        private void GridAusgemustert_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            //hier muss eigentlich nichts drin stehen
            Cursor = Cursors.Arrow;
            return;
        }
    }
}
