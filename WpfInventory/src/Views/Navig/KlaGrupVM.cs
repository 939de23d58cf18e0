/*
 * A tree node for a class or group. Its constructor picks an icon from the runtime type and the
 * name. Persons are created as PersonVM children when the base tree-item class calls LoadChildren.
 * Persons are fetched through the person service only when the entity's list is empty, and load
 * errors are logged, not thrown.
 */
using Entities;
using InterfacesService;
using InventoryBibliothek;
using InventoryDBLib;
using System;

namespace WpfInventory.Views.Navig
{
	public class KlaGrupVM : TreeViewItemVM
	{
		public ILernmittelService _lernmittelService;
		public IDataService _dataService;
		public IPersonenService _personenService;
		private WpfInventory.Helpers.ConverterPersonToIcon cpti = new WpfInventory.Helpers.ConverterPersonToIcon();
		private Entities.MetaKlasse _KlasseOderGruppe;
		private bool _FilterActive = false;
		private string _Bezeichnung = null;
		private string _Icon = @"..\..\Images\InvICON.ico"; 

		/// <summary>
		/// Passes a null parent, so expanding this node does not expand anything above it. Example:
		/// a Klasse entity gets Klasse.png. Any other type gets Gruppe.png. A node whose name
		/// equals the special node name gets Gruppe.png in either case. That name comes from the
		/// helper, or is "Gäste" when the helper's value is empty.
		/// </summary>
		public KlaGrupVM(MetaKlasse KlaGrup, ILernmittelService u_ls, IDataService u_ds, IPersonenService personenService) : base(null, true)
		{
			string nameSonderKnoten = helper.hlpNamePraktikantenKnoten;
			if (string.IsNullOrEmpty(nameSonderKnoten))
			{
				nameSonderKnoten = "Gäste";
			}
			_personenService = personenService;
			_KlasseOderGruppe = KlaGrup;
            _lernmittelService = u_ls;
			_dataService = u_ds;
			_Bezeichnung = KlaGrup?.Bezeichnung;
			if (_KlasseOderGruppe?.GetType().ToString() == "Entities.Klasse")
			{
				Icon = @"..\..\Images\Klasse.png"; ;
			}
			else
			{
				Icon = @"..\..\Images\Gruppe.png"; ;
			}
			if (_Bezeichnung == nameSonderKnoten)
			{
				Icon = @"..\..\Images\Gruppe.png";
			}
		}

		public MetaKlasse KlasseOderGruppe
		{
			get
			{
				return _KlasseOderGruppe;
			}

			set
			{
				_KlasseOderGruppe = value;
			}
		}

		/// <summary>
		/// Does nothing while FilterActive is true or no entity is set. Children are rebuilt from
		/// scratch each call and null persons are skipped.
		/// </summary>
		public override void LoadChildren()
		{
			try
			{
				if (!FilterActive && _KlasseOderGruppe != null)
				{
					Entities.MetaKlasse kg = _KlasseOderGruppe;
					if (kg.Personen.Count == 0)
					{
                        kg.Personen.Clear();
                        // kg is passed by ref, so the loop below enumerates whatever kg refers to
                        // once the service returns.
                        _personenService.InitSchuelerLazyLoad(ref kg);
					}
					this.Children.Clear();
					foreach (Person p in kg.Personen)
					{
						if (p != null)
						{
							this.Children.Add(new PersonVM(p, this, _lernmittelService, cpti));
						}
					}
				}
			}
			catch (Exception ex)
			{
				log.Error(ex);
			}
		}

		public bool FilterActive
		{
			get
			{
				return _FilterActive;
			}

			set
			{
				_FilterActive = value;
			}
		}

		public string Bezeichnung
		{
			get
			{
				return _Bezeichnung;
			}

			set
			{
				_Bezeichnung = value;
			}
		}

		public string Icon
		{
			get
			{
				return _Icon;
			}

			set
			{
				_Icon = value;
			}
		}
	}
}
