/*
 * Code-behind for a booking view with a scanner text box, a data grid and a status indicator. Text
 * entered in the scanner box is handed to the VorgangBuchenVM on Return. A two-second
 * DispatcherTimer pulls keyboard focus back to that box when the view model's OptLogikFocusCatcher
 * option is on. The shared flag blockScannerFocusTimer stops this while a grid cell is edited or
 * the mouse is over a combo box. Remark edits in the grid are written through the view model's
 * _lmService. After a header drag, column order and widths are saved under the group
 * "VorgangBuchenGrid1", and DataGrid_ReadConfig applies them again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Navigation;
using WpfInventory.Common.Infrastructure;
using Microsoft.Win32;
using Unity;
using EFEntities;
using Entities;
using System.Runtime.ConstrainedExecution;
using System.Diagnostics;
using System.Windows.Threading;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für VorgangBuchen.xaml
    /// </summary>
    public partial class VorgangBuchen : UserControl
    {
        /// <summary>
        /// Backing field that is kept in step with the indicator colour: each place that calls
        /// SetColorLabel also sets this flag to the same value.
        /// </summary>
        bool _flagLostFocus = false;
        public bool flagLostFocus
        {
            get { return _flagLostFocus; }
            set { _flagLostFocus = value; }
        }
        /// <summary>
        /// Filled lazily from the view model on the first timer tick that finds a DataContext; it
        /// stays null until then.
        /// </summary>
        public IUnityContainer _container;
        /// <summary>
        /// While true, the focus timer leaves focus where it is. It is set by grid edits, a
        /// double-click on an editable column and hovering a combo box, and cleared by edit end,
        /// combo box leave and mouse enter on the scanner box.
        /// </summary>
        bool blockScannerFocusTimer;

        /// <summary>
        /// Marks that a column header drag finished, so the next ColumnReordered or MouseLeave
        /// saves the layout once and then clears it.
        /// </summary>
        bool _merkerColumnDrag = false;

        DispatcherTimer focusTimer;
        /// <summary>
        /// Indicator brushes built once in InitBrushes: tmpCfalse for "scanner not focused",
        /// tmpCtrue for "scanner focused".
        /// </summary>
        LinearGradientBrush tmpCfalse = new LinearGradientBrush();
        LinearGradientBrush tmpCtrue = new LinearGradientBrush();
        public VorgangBuchen()
        {
            InitializeComponent();

            InitBrushes();


            this.ScanInp.Focus();

            focusTimer = new DispatcherTimer();
            focusTimer.Tick += focusTimer_Tick;
            
            // The timer runs while the view is in the visual tree: it starts here and on each
            // Loaded, and stops on Unloaded.
            focusTimer.Interval = TimeSpan.FromMilliseconds(2000);
            focusTimer.Start();
            this.Loaded += (s, e) => focusTimer.Start();
            this.Unloaded += (s, e) => focusTimer.Stop();
        }

        /// <summary>
        /// The finalizer detaches the Tick handler; any exception from that is only logged.
        /// </summary>
        ~VorgangBuchen()
        {
            try
            {
                focusTimer.Tick -= focusTimer_Tick;
            }
            catch (Exception ex)
            {
                WpfInventory.Common.Infrastructure.ObservableObject.log.Error(ex);
            }

        }

        /// <summary>
        /// Both brushes have the same geometry and stop offsets and differ only in stop colours.
        /// Above offset 0.533 the first colour is solid, between 0.533 and 0.881 it blends into the
        /// second, and below 0.881 the second colour fills the rest.
        /// </summary>
        private void InitBrushes()
        {
            
            tmpCfalse.EndPoint = new Point(0.5, 1);
            tmpCfalse.StartPoint = new Point(0.5, 0);
            // With RelativeToBoundingBox, the points (0.5,0) and (0.5,1) run from the top centre
            // to the bottom centre of whatever element gets the brush.
            tmpCfalse.MappingMode = BrushMappingMode.RelativeToBoundingBox;
            GradientStop grad = new GradientStop();
            grad.Color = Color.FromArgb(255, 252, 173, 185);
            grad.Offset = 0.881;
            tmpCfalse.GradientStops.Add(grad);
            GradientStop grad2 = new GradientStop();
            grad2.Color = Color.FromArgb(255, 180, 240, 248);
            grad2.Offset = 0.533;
            tmpCfalse.GradientStops.Add(grad2);

            tmpCtrue.EndPoint = new Point(0.5, 1);
            tmpCtrue.StartPoint = new Point(0.5, 0);
            tmpCtrue.MappingMode = BrushMappingMode.RelativeToBoundingBox;
            GradientStop grad3 = new GradientStop();
            grad3.Color = Color.FromArgb(255, 8, 173, 185);
            grad3.Offset = 0.881;
            tmpCtrue.GradientStops.Add(grad3);
            GradientStop grad4 = new GradientStop();
            grad4.Color = Color.FromArgb(255, 190, 240, 248);
            grad4.Offset = 0.533;
            tmpCtrue.GradientStops.Add(grad4);
        }

        /// <summary>
        /// Only Return is handled, and it is marked handled even when the box is empty. Non-empty
        /// text goes to the view model, which is assumed to be the DataContext, and the box is then
        /// cleared so the next scan starts fresh.
        /// </summary>
        private void TextBox_KeyUp_1(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                e.Handled = true;
                if (this.ScanInp.Text != string.Empty)
                {
                    var tmp = (VorgangBuchenVM)this.DataContext;
                    tmp.ScannerInputReturnKeyPressed(ScanInp.Text);
                    this.ScanInp.Text = string.Empty;
                }
            }
        }

        /// <summary>
        /// Losing focus switches the indicator to the "not focused" brush. It does not change
        /// blockScannerFocusTimer, so the next tick may take focus back.
        /// </summary>
        private void ScanInp_LostFocus(object sender, RoutedEventArgs e)
        {
            flagLostFocus = false;
            SetColorLabel(false);


        }

        /// <summary>
        /// Hovering the scanner box grabs focus and clears any block left over from an edit or a
        /// combo box.
        /// </summary>
        private void ScanInp_MouseEnter(object sender, MouseEventArgs e)
        {
            this.ScanInp.Focus();
            blockScannerFocusTimer = false;

            SetColorLabel(true);
            flagLostFocus = true;
        }

        /// <summary>
        /// On each tick, a block forces the "not focused" state. Without a block, the state depends
        /// on OptLogikFocusCatcher: when it is on, the scanner box is refocused and the indicator
        /// goes green; when it is off, the indicator shows "not focused". Exceptions are logged, so
        /// the timer keeps running.
        /// </summary>
        private void focusTimer_Tick(object sender, EventArgs e)
        {
            try
            {


                if (this.DataContext != null)
                {
                    VorgangBuchenVM tmpThis = this.DataContext as VorgangBuchenVM;
                    // Container is copied once; later ticks reuse it.
                    if (_container == null)
                    {
                        _container = tmpThis._container;
                    }
                    if (blockScannerFocusTimer)
                    {
                        flagLostFocus = false;
                        SetColorLabel(false);
                    }
                    else if (tmpThis.OptLogikFocusCatcher)
                    {
                        ScanInp.Focus();
                        flagLostFocus = true;
                        SetColorLabel(true);
                    }
                    else
                    {
                        // Focus Methode aus Applikations Einstellungen
                        flagLostFocus = false;
                        SetColorLabel(false);
                    }
                }
            }
            catch (Exception ex)
            {
                WpfInventory.Common.Infrastructure.ObservableObject.log.Error(ex);
            }
        }

        /// <summary>
        /// A double-click on a column whose header text is exactly "Bemerkung", "Vorgang Art" or
        /// "Zustand-Neu" blocks the focus timer, so the editor keeps focus. Double-clicks on other
        /// columns leave the flag as it was.
        /// </summary>
        private void DataGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                var tmpThis = this.DataContext as VorgangBuchenVM;
                if (dgVorgang != null)
                {
                    var tmppr = dgVorgang.CurrentCell;
                    if (dgVorgang.CurrentCell.Column != null)
                    {
                        string columnName = dgVorgang.CurrentCell.Column.Header.ToString();
                        if (columnName == "Bemerkung" || columnName == "Vorgang Art" || columnName == "Zustand-Neu")
                        {
                            blockScannerFocusTimer = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WpfInventory.Common.Infrastructure.ObservableObject.log.Error(ex);
            }
        }



        /// <summary>
        /// Runs when the current cell moves. A remark still marked hasChanges on the row is written
        /// first, then the Leihnehmer column is handled. Nothing happens when no column is current.
        /// </summary>
        private void DataGrid_CurrentCellChanged(object sender, EventArgs e)
        {

            if (dgVorgang.CurrentCell.Column != null)
            {
                VorgangBuchenVM tmpDC = this.DataContext as VorgangBuchenVM;

                VorgangBuchenObj tmpChanges = (VorgangBuchenObj)dgVorgang.CurrentCell.Item;

                // Writing the remark and clearing hasChanges stops the same remark from being
                // saved again on the next cell change.
                if (tmpChanges.hasChanges)
                {
                    tmpDC._lmService.SetExemplarBemerkung(tmpChanges.IdExemplar, tmpChanges.Bemerkung);
                    tmpChanges.hasChanges = false;

                    

                }
                // Clicking the Leihnehmer column re-sends that row's borrower as if scanned, but
                // only when the view model has an AktuellePerson. The prefix comes from personArt:
                // Student or Secretary with id 42 gives "S42", Lehrkraft with id 17 gives "L17".
                // The call is the same whether or not the id matches the current person; other
                // person kinds send nothing.
                if (dgVorgang.CurrentCell.Column.Header.ToString() == "Leihnehmer")
                {
                    try
                    {
                        if (tmpChanges != null)
                        {
                            if (tmpDC.AktuellePerson != null)
                            {
                                if (tmpChanges.IdLeihnehmer != tmpDC.AktuellePerson.Id)
                                {
                                    if (tmpChanges.personArt == PersonArt.Student)
                                    {
                                        tmpDC.ScannerInputReturnKeyPressed("S" + tmpChanges.IdLeihnehmer.ToString());

                                    }
                                    else if (tmpChanges.personArt == PersonArt.Lehrkraft)
                                    {
                                        tmpDC.ScannerInputReturnKeyPressed("L" + tmpChanges.IdLeihnehmer.ToString());
                                    }
                                    else if (tmpChanges.personArt == PersonArt.Secretary)
                                    {
                                        tmpDC.ScannerInputReturnKeyPressed("S" + tmpChanges.IdLeihnehmer.ToString());
                                    }
                                }
                                else
                                {
                                    if (tmpChanges.personArt == PersonArt.Student)
                                    {
                                        tmpDC.ScannerInputReturnKeyPressed("S" + tmpChanges.IdLeihnehmer.ToString());

                                    }
                                    if (tmpChanges.personArt == PersonArt.Lehrkraft)
                                    {
                                        tmpDC.ScannerInputReturnKeyPressed("L" + tmpChanges.IdLeihnehmer.ToString());
                                    }
                                    if (tmpChanges.personArt == PersonArt.Secretary)
                                    {
                                        tmpDC.ScannerInputReturnKeyPressed("S" + tmpChanges.IdLeihnehmer.ToString());
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        WpfInventory.Common.Infrastructure.ObservableObject.log.Error(ex);
                    }
                }
            }

        }

        /// <summary>
        /// Entering edit mode blocks the focus timer so it does not pull focus out of the cell
        /// editor.
        /// </summary>
        private void dgVorgang_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            blockScannerFocusTimer = true;
        }

        /// <summary>
        /// For the "Bemerkung" column, the text is read from the editing TextBox, because the bound
        /// item may not be updated yet, and it is saved at once. hasChanges is then cleared so
        /// CurrentCellChanged does not write it again. The timer block is lifted for every column.
        /// </summary>
        private void dgVorgang_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            try
            {
                if (e.Column.Header.ToString() == "Bemerkung")
                {
                    VorgangBuchenObj tmpChanges = (VorgangBuchenObj)dgVorgang.CurrentCell.Item;
                    VorgangBuchenVM tmpDC = this.DataContext as VorgangBuchenVM;
                    var tmpTextBox = e.EditingElement as TextBox;
                    tmpDC._lmService.SetExemplarBemerkung(tmpChanges.IdExemplar, tmpTextBox.Text);
                    tmpChanges.hasChanges = false;
                }
                blockScannerFocusTimer = false;
            }
            catch (Exception ex)
            {
                WpfInventory.Common.Infrastructure.ObservableObject.log.Error(ex);
            }
        }

        /// <summary>
        /// false selects tmpCfalse and true selects tmpCtrue for the indicator's background.
        /// </summary>
        private void SetColorLabel(bool lostfoc)
        {
            if (lostfoc == false)
            {
                IndicatorMouseEnter.Background = tmpCfalse;
            }
            else
            {
                IndicatorMouseEnter.Background = tmpCtrue; ;
            }
        }

        /// <summary>
        /// While the mouse is over a combo box, the timer must not steal focus from its drop-down,
        /// so the view blocks it and shows "not focused".
        /// </summary>
        private void ComboBox_MouseEnter(object sender, MouseEventArgs e)
        {
            blockScannerFocusTimer = true;
            this.flagLostFocus = false;
            SetColorLabel(false);
        }



        /// <summary>
        /// Leaving the combo box lifts the block and shows "focused" straight away, before the next
        /// tick actually moves focus.
        /// </summary>
        private void ComboBox_MouseLeave(object sender, MouseEventArgs e)
        {
            blockScannerFocusTimer = false;
            this.flagLostFocus = true;
            SetColorLabel(true);
        }

        /// <summary>
        /// Only sets the marker; the save is done later by ColumnReordered or MouseLeave, whichever
        /// comes first.
        /// </summary>
        private void DataGrid_ColumnHeaderDragCompleted(object sender, System.Windows.Controls.Primitives.DragCompletedEventArgs e)
        {
            _merkerColumnDrag = true;
        }

        private void DataGrid_MouseLeave(object sender, MouseEventArgs e)
        {
            if (_merkerColumnDrag)
            {
                this.SaveConfiginDB();
                _merkerColumnDrag = false;
            }
        }

        /// <summary>
        /// Writes one record per grid column: ident is the DisplayIndex, ident2 is the numeric
        /// width, value is the header text, and all share the group "VorgangBuchenGrid1". Nothing
        /// is saved when the DataContext is not a VorgangBuchenVM, and errors are shown in a
        /// message box.
        /// </summary>
        public void SaveConfiginDB()
        {
            VorgangBuchenVM tmpDC = this.DataContext as VorgangBuchenVM;
            try
            {
                if (tmpDC != null)
                {
                    List<InvConfigListe> tmpInvConfig = new List<InvConfigListe>();
                    foreach (System.Windows.Controls.DataGridColumn item in dgVorgang.Columns)
                    {
                        InvConfigListe rec = new InvConfigListe();
                        int index1 = item.DisplayIndex;
                        rec.ident = index1;
                        double index2 = item.Width.Value;
                        rec.ident2 = index2;
                        rec.identgruppe = "VorgangBuchenGrid1";
                        rec.value = item.Header.ToString();
                        tmpInvConfig.Add(rec);
                    }
                    tmpDC._ConfigurationService.SetConfigParameter(tmpInvConfig);
                }

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return;
            }
        }

        /// <summary>
        /// Columns are matched to stored records by header text, and records with no matching
        /// column are skipped. A stored width below 15 becomes 80 (stored 10 gives 80, stored 120
        /// stays 120). A negative ident keeps the column's current position. Any exception is
        /// dropped, leaving the default layout.
        /// </summary>
        public void DataGrid_ReadConfig()
        {
            try
            {
                var tmpDC = this.DataContext as VorgangBuchenVM;
                if (tmpDC != null)
                {
                    List<InvConfigListe> tmpInvConfig = tmpDC._ConfigurationService.GetConfigParameter("VorgangBuchenGrid1");
                    if (tmpInvConfig != null)
                    {
                        foreach (InvConfigListe item in tmpInvConfig)
                        {
                            var tmp = dgVorgang.Columns.Where(s => s.Header.ToString() == item.value).FirstOrDefault();
                            if (tmp != null)
                            {
                                if (item.ident2 < 15)
                                {
                                    tmp.Width = 80;
                                }
                                else
                                {
                                    tmp.Width = item.ident2;
                                }
                                if (item.ident >= 0)
                                {
                                    tmp.DisplayIndex = item.ident;
                                }
                            }
                        }
                        dgVorgang.UpdateLayout();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Saves the layout after a reorder that came from a header drag; clearing the marker stops
        /// MouseLeave from saving a second time.
        /// </summary>
        private void dgVorgang_ColumnReordered(object sender, DataGridColumnEventArgs e)
        {
            if (_merkerColumnDrag)
            {
                this.SaveConfiginDB();
                _merkerColumnDrag = false;
            }
        }

        private void dgVorgang_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        private void dgVorgang_Selected(object sender, RoutedEventArgs e)
        {
        }

        private void dgVorgang_ManipulationCompleted(object sender, ManipulationCompletedEventArgs e)
        {
        }

        /// <summary>
        /// Opens the link's absolute URI as a new process and marks the event handled. If the start
        /// fails, the exception is dropped and the event stays unhandled.
        /// </summary>
        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri));
                e.Handled = true;
            }
            catch (Exception)
            {

            }

        }
    }
}
