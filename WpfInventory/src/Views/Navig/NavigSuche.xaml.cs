/*
 * Defines a filter dialog and the state behind it. NavigSuche is the window: its three buttons
 * close it through DialogResult and record in Reloaditems which of them was used. NavigSucheVM
 * holds the filter flags, with Sid_ defaults picked in its constructor from the host program that
 * ConfigurationDatabase reports, and RemoveSettings puts the flags back into a fixed reset state.
 * objFilterNavigator holds the same kinds of flags as plain properties with no change
 * notification.
 */
using System.Windows;
using System.Windows.Controls;
using WpfInventory.Common;
using WpfInventory.Common.Infrastructure;
using Entities;
using InterfacesService;
using InventoryBibliothek;

namespace WpfInventory.Views.Navig
{
	/// <summary>
	/// Interaction logic for NavigSuche.xaml
	/// </summary>
	public partial class NavigSuche : Window
	{
		/// <summary>
		/// Backing field for Reloaditems; false until a button sets it, and each of the three
		/// buttons sets it before closing.
		/// </summary>
		private bool _reloadItems;

		public NavigSuche( )
		{
			this.InitializeComponent( );
		}

		/// <summary>
		/// Accepting: DialogResult becomes true and Reloaditems false; assigning DialogResult
		/// closes a window opened with ShowDialog, so Reloaditems is set first.
		/// </summary>
		private void Button_Click( object sender, RoutedEventArgs e )
		{
			Reloaditems = false;
			this.DialogResult = true;
		}

		/// <summary>
		/// Cancelling: DialogResult becomes false and Reloaditems stays false.
		/// </summary>
		private void Button_Click_1( object sender, RoutedEventArgs e )
		{
			Reloaditems = false;
			this.DialogResult = false;
		}

		/// <summary>
		/// DialogResult is false here as well, so this button can only be told apart from
		/// cancelling by Reloaditems, which is true only on this path.
		/// </summary>
		private void Button_Click_2( object sender, RoutedEventArgs e )
		{
			Reloaditems = true;
			this.DialogResult = false;
		}

		#region propeties
		/// <summary>
		/// Plain property with no change notification; it only separates the two buttons that leave
		/// DialogResult false.
		/// </summary>
		public bool Reloaditems
		{
			get { return _reloadItems; }
			set { _reloadItems = value; }
		}
		#endregion
	}
	/// <summary>
	/// Bindable filter state for the dialog; every flag except SchildProps raises PropertyChanged
	/// with its own name when set through its property.
	/// </summary>
	public class NavigSucheVM : ObservableObject
	{
		public NavigSucheVM( )
		{
			// These seven are written to the backing fields directly, so no PropertyChanged is
			// raised for them during construction; the three ShowLMverkauft flags keep the default
			// false.
			_OhneGirls = false;
			_Abgaenger = false;
			_OhneJungs = false;
			_SchuelerMitLM = false;
			_SchuelerMitLMold = false;
			_SchuelerOhneLM = false;
			_ShowMahnproblem = false;
			// For host TER, SchildProps is on and Neuaufnahme, Warteliste, Abgnger, Abschluss and
			// Extern start set while Aktiv and Beurlaubt start clear; for any other host every
			// Sid_ flag starts false. These go through the setters, so they raise notifications.
			if( ConfigurationDatabase.GetSVPrg( ) == InventoryBibliothek.helpers.HostProgramm.TER )
			{
				SchildProps = true;
				Sid_Neuaufnahme = true;
				Sid_Warteliste = true;
				Sid_Aktiv = false;
				Sid_Beurlaubt = false;
				Sid_Abgnger = true;
				Sid_Abschluss = true;
				Sid_Extern = true;
			}
			else
			{
				SchildProps = false;
				Sid_Neuaufnahme = false;
				Sid_Warteliste = false;
				Sid_Aktiv = false;
				Sid_Beurlaubt = false;
				Sid_Abgnger = false;
				Sid_Abschluss = false;
				Sid_Extern = false;
			}
		}

		#region Vars
		private bool _schildProps;
		#endregion

		private bool _SchuelerMitLM, _SchuelerMitLMold, _SchuelerOhneLM, _Abgaenger, _OhneGirls, _OhneJungs, _ShowMahnproblem, _ShowLMverkauft;
		private bool _ShowLMverkauftNB, _ShowLMverkauftBez;

		private bool _Sid_Neuaufnahme, _Sid_Warteliste, _Sid_Aktiv, _Sid_Beurlaubt, _Sid_Abgnger, _Sid_Abschluss, _Sid_Extern;



		/// <summary>
		/// Override left empty: this view model registers no commands.
		/// </summary>
		public override void AnmeldenAnCommands( )
		{
		}

		#region propeties
		/// <summary>
		/// Set only by the constructor from the host check; raises no PropertyChanged, so a later
		/// change would not reach bindings.
		/// </summary>
		public bool SchildProps
		{
			get { return _schildProps; }
			set { _schildProps = value; }
		}



		public bool SchuelerMitLM
		{
			get => _SchuelerMitLM;
			set
			{
				_SchuelerMitLM = value;
				RaisePropertyChanged( "SchuelerMitLM" );
			}
		}

		public bool SchuelerMitLMold
		{
			get => _SchuelerMitLMold;
			set
			{
				_SchuelerMitLMold = value;
				RaisePropertyChanged( "SchuelerMitLMold" );
			}
		}

		public bool SchuelerOhneLM
		{
			get => _SchuelerOhneLM;
			set
			{
				_SchuelerOhneLM = value;
				RaisePropertyChanged( "SchuelerOhneLM" );
			}
		}

		public bool Abgaenger
		{
			get => _Abgaenger;
			set
			{
				_Abgaenger = value;
				RaisePropertyChanged( "Abgaenger" );
			}
		}

		public bool OhneGirls
		{
			get => _OhneGirls;
			set
			{
				_OhneGirls = value;
				RaisePropertyChanged( "OhneGirls" );
			}
		}

		public bool OhneJungs
		{
			get => _OhneJungs;
			set
			{
				_OhneJungs = value;
				RaisePropertyChanged( "OhneJungs" );
			}
		}

		public bool ShowMahnproblem
		{
			get => _ShowMahnproblem;
			set
			{
				_ShowMahnproblem = value;
				RaisePropertyChanged( "ShowMahnproblem" );
			}
		}

		public bool ShowLMverkauft
		{
			get => _ShowLMverkauft;
			set
			{
				_ShowLMverkauft = value;
				RaisePropertyChanged( "ShowLMverkauft" );
			}
		}

		public bool ShowLMverkauftNB
		{
			get => _ShowLMverkauftNB;
			set
			{
				_ShowLMverkauftNB = value;
				RaisePropertyChanged( "ShowLMverkauftNB" );
			}
		}

		public bool ShowLMverkauftBez
		{
			get => _ShowLMverkauftBez;
			set
			{
				_ShowLMverkauftBez = value;
				RaisePropertyChanged( "ShowLMverkauftBez" );
			}
		}

		public bool Sid_Neuaufnahme
		{
			get => _Sid_Neuaufnahme;
			set
			{
				_Sid_Neuaufnahme = value;
				RaisePropertyChanged( "Sid_Neuaufnahme" );
			}
		}

		public bool Sid_Warteliste
		{
			get => _Sid_Warteliste;
			set
			{
				_Sid_Warteliste = value;
				RaisePropertyChanged( "Sid_Warteliste" );
			}
		}

		public bool Sid_Aktiv
		{
			get => _Sid_Aktiv;
			set
			{
				_Sid_Aktiv = value;
				RaisePropertyChanged( "Sid_Aktiv" );
			}
		}

		public bool Sid_Beurlaubt
		{
			get => _Sid_Beurlaubt;
			set
			{
				_Sid_Beurlaubt = value;
				RaisePropertyChanged( "Sid_Beurlaubt" );
			}
		}

		public bool Sid_Abgnger
		{
			get => _Sid_Abgnger;
			set
			{
				_Sid_Abgnger = value;
				RaisePropertyChanged( "Sid_Abgnger" );
			}
		}

		public bool Sid_Abschluss
		{
			get => _Sid_Abschluss;
			set
			{
				_Sid_Abschluss = value;
				RaisePropertyChanged( "Sid_Abschluss" );
			}
		}

		public bool Sid_Extern
		{
			get => _Sid_Extern;
			set
			{
				_Sid_Extern = value;
				RaisePropertyChanged( "Sid_Extern" );
			}
		}



		#endregion

		/// <summary>
		/// Resets through the setters so bound controls update: the seven selection flags become
		/// false, and among the Sid_ flags only Neuaufnahme, Warteliste and Extern are set. This
		/// differs from both constructor branches, e.g. for TER Abgnger and Abschluss start true
		/// but are false after a reset.
		/// </summary>
		public void RemoveSettings( )
		{
			Abgaenger = false;
			OhneJungs = false;
			OhneGirls = false;
			SchuelerOhneLM = false;
			SchuelerMitLM = false;
			SchuelerMitLMold = false;
			ShowMahnproblem = false;


			Sid_Neuaufnahme = true;
			Sid_Warteliste = true;
			Sid_Aktiv = false;
			Sid_Beurlaubt = false;
			Sid_Abgnger = false;
			Sid_Abschluss = false;
			Sid_Extern = true;
		}
	}

	/// <summary>
	/// Carries the NavigSucheVM flag names as plain properties, except that the Mahnproblem flag is
	/// called MitMahnproblem here; nothing in the class raises change notifications or checks
	/// combinations of flags.
	/// </summary>
	public class objFilterNavigator
	{
		#region Vars
		private bool _SchuelerMitLMold;
		private bool _SchuelerMitLM;
		private bool _SchuelerOhneLM;
		private bool _Abgaenger;
		private bool _OhneGirls;
		private bool _OhneJungs;
		private bool _mitMahnproblem;
		private bool _ShowLMverkauft;
		#endregion
		public objFilterNavigator( )
		{
		}
		#region props
		public bool MyProperty { get; set; }

		public bool SchuelerMitLMold
		{
			get { return _SchuelerMitLMold; }
			set { this._SchuelerMitLMold = value; }
		}

		public bool SchuelerMitLM
		{
			get { return _SchuelerMitLM; }
			set { _SchuelerMitLM = value; }
		}

		public bool SchuelerOhneLM
		{
			get { return _SchuelerOhneLM; }
			set { _SchuelerOhneLM = value; }
		}

		public bool Abgaenger
		{
			get { return _Abgaenger; }
			set { _Abgaenger = value; }
		}

		public bool OhneGirls
		{
			get { return _OhneGirls; }
			set { this._OhneGirls = value; }
		}

		public bool OhneJungs
		{
			get { return _OhneJungs; }
			set { _OhneJungs = value; }
		}

		public bool MitMahnproblem
		{
			get { return _mitMahnproblem; }
			set { _mitMahnproblem = value; }
		}

		public bool ShowLMverkauft
		{
			get { return _ShowLMverkauft; }
			set { this._ShowLMverkauft = value; }
		}

		public bool Sid_Neuaufnahme { get; set; }
		public bool Sid_Warteliste { get; set; }
		public bool Sid_Aktiv { get; set; }
		public bool Sid_Beurlaubt { get; set; }
		public bool Sid_Abgnger { get; set; }
		public bool Sid_Abschluss { get; set; }
		public bool Sid_Extern { get; set; }

		public bool ShowLMverkauftNB { get; set; }

		/// <summary>
		/// Setter is internal, so unlike the other flags only code in this assembly can set it.
		/// </summary>
		public bool ShowLMverkauftBez { get; internal set; }
		#endregion
	}
}
