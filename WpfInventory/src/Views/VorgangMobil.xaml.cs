/*
 * Backs a window that lists mobile export records and lets a grid cell select a borrower.
 * VorgangMobil reacts to the current cell moving onto the Leihnehmer column by passing a prefixed
 * id to ScannerInputReturnKeyPressed on the VorgangBuchenVM in its DataContext. VorgangMobilVM
 * loads the records from IImportService into GridListMobil when constructed and can ask for a file
 * path kept in application settings.
 */
using Entities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using WpfInventory.Common;
using WpfInventory.Common.Infrastructure;
using System.Collections.ObjectModel;
using InterfacesService;

namespace WpfInventory.Views
{
	/// <summary>
	/// Interaction logic for VorgangMobil.xaml
	/// </summary>
	public partial class VorgangMobil : Window
	{
		public VorgangMobil( )
		{
			this.InitializeComponent( );
		}


		private void DataGrid_CurrentCellChanged( object sender, EventArgs e )
		{
			var grid = (DataGrid) sender;
			// Column is null when no cell is current, and the header text must equal Leihnehmer
			// exactly for anything to happen.
			if( grid.CurrentCell.Column != null )
			{
				if( grid.CurrentCell.Column.Header.ToString( ) == "Leihnehmer" )
				{
					// The row cast throws InvalidCastException if the grid holds anything other
					// than VorgangBuchenObj.
					var pers = (VorgangBuchenObj) grid.CurrentCell.Item;
					var item = this.DataContext as VorgangBuchenVM;
					if( pers.IdLeihnehmer != item.AktuellePerson.Id )
					{
						// The id is prefixed S for Schueler and L otherwise, e.g. a Schueler with
						// IdLeihnehmer 42 sends S42.
						if( pers.personArt == EFEntities.PersonArt.Schueler )
						{
							item.ScannerInputReturnKeyPressed( "S" + pers.IdLeihnehmer.ToString( ) );
						}
						else
						{
							item.ScannerInputReturnKeyPressed( "L" + pers.IdLeihnehmer.ToString( ) );
						}
					}
					else
					{
						// When the row's borrower is already AktuellePerson, only Schueler and
						// Lehrer send anything; other kinds are ignored.
						if( pers.personArt == EFEntities.PersonArt.Schueler )
						{
							item.ScannerInputReturnKeyPressed( "S" + pers.IdLeihnehmer.ToString( ) );
						}
						if( pers.personArt == EFEntities.PersonArt.Lehrer )
						{
							item.ScannerInputReturnKeyPressed( "L" + pers.IdLeihnehmer.ToString( ) );
						}
					}
				}
			}
		}

	}

	public class VorgangMobilVM : ObservableObject
	{
		#region Eigene Vars
		private List<List<VorgangBuchenObj>> ListeExterneDaten { get; set; }
		#endregion

		#region Service 
		private readonly IImportService _ImportService;
		#endregion

		#region Mitglieder
		private ObservableCollection<BU_MOBIL> _GridListMobil;


		private ObservableCollection<BU_MOBIL> _GridListVorgang;
		#endregion


		#region Konstruktor

		/// <summary>
		/// Reads all export data once here; GridListVorgang is not filled and stays null until set.
		/// </summary>
		public VorgangMobilVM( IImportService u_is )
		{
			_ImportService = u_is;
			GridListMobil = new ObservableCollection<BU_MOBIL>( _ImportService.ReadAllMobilExportData( ) );
		}

		#endregion

		public override void AnmeldenAnCommands( )
		{
		}


		/// <summary>
		/// CheckFileExists keeps the dialog from accepting names of files that do not exist;
		/// cancelling overwrites the stored path with an empty string instead of keeping the
		/// previous one.
		/// </summary>
		private void GetEDFilePathViaBrowser( )
		{
			var op = new System.Windows.Forms.OpenFileDialog( );
			op.CheckFileExists = true;
			if( op.ShowDialog( ) == System.Windows.Forms.DialogResult.OK )
			{
				Properties.Settings.Default.ExterneDatenFilePath = op.FileName;
			}
			else
			{
				Properties.Settings.Default.ExterneDatenFilePath = String.Empty;
			}
		}



		#region Mitglieder

		/// <summary>
		/// Replacing the collection raises PropertyChanged so the grid rebinds; adding or removing
		/// items is reported by ObservableCollection itself.
		/// </summary>
		public ObservableCollection<BU_MOBIL> GridListMobil
		{
			get => _GridListMobil;
			set
			{
				_GridListMobil = value;
				RaisePropertyChanged( "GridListMobil" );
			}
		}

		public ObservableCollection<BU_MOBIL> GridListVorgang
		{
			get => _GridListVorgang;
			set
			{
				_GridListVorgang = value;
				RaisePropertyChanged( "GridListVorgang" );
			}
		}



		#endregion

	}
}
