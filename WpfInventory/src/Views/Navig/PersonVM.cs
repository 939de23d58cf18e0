/*
 * A tree node for one person. Its copies are listed as LernmittelVM children when the base class
 * calls LoadChildren.
 */
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System.Windows;

namespace WpfInventory.Views.Navig
{
	public class PersonVM : TreeViewItemVM
	{
		private ILernmittelService _lernmittelService;
		private Entities.Person _Person;
		private string _Bezeichnung;
		public bool preventReloadTwice = false;
		private string _icon = @"..\..\Images\PersonM.png";

		/// <summary>
		/// The icon comes from the person-to-icon converter. A null person keeps the default icon
		/// and a null name.
		/// </summary>
		public PersonVM(Person u_Person, KlaGrupVM u_ParentNode, ILernmittelService u_ls, WpfInventory.Helpers.ConverterPersonToIcon cpti)
			: base(u_ParentNode, true)
		{

			_lernmittelService = u_ls;
			_Person = u_Person;
			if (_Person != null)
			{
				Icon = (string)cpti.Convert(_Person,null, null, null);
				_Bezeichnung = _Person.Bezeichnung;

			}
		}

		public Person objPerson
		{
			get
			{
				return _Person;
			}

			set
			{
				_Person = value;
			}
		}

		/// <summary>
		/// The flag stays true during the load, so a nested LoadChildren call made meanwhile
		/// returns at once. Copies are queried by the person's Id, passed as a string, and by
		/// personArt; objPerson must therefore be non-null.
		/// </summary>
		public override void LoadChildren()
		{
			if (!preventReloadTwice)
			{
				preventReloadTwice = true;
				this.Children.Clear();
                foreach (Exemplar l in _lernmittelService.GetExemplarePerson(objPerson.Id.ToString(), objPerson.personArt))
				{
					this.Children.Add(new LernmittelVM(l, this));
				}
				preventReloadTwice = false;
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
			get { return _icon; }
			set { _icon = value; }
		}
	}
}
