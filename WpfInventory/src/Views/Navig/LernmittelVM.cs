/*
 * A leaf tree node for one copy, showing the copy's title; the copy must not be null when
 * Bezeichnung is read.
 */
using Entities;
using System.Windows;

namespace WpfInventory.Views.Navig
{
	public class LernmittelVM : TreeViewItemVM
	{
		private readonly Exemplar _lernmittel;

		public LernmittelVM(Exemplar exem, PersonVM parentState)
			: base(parentState, false)
		{
			_lernmittel = exem;
		}

		public Exemplar Lernmittel 
		{
			get { return _lernmittel; }
		}
		public string Bezeichnung
		{
			get
			{
				return _lernmittel.Titel;
			}
		}
	}
}
