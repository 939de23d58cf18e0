/*
 * The base class for navigation tree nodes. It holds the parent link, an observable child list and
 * the expanded, selected, collapsed and focusable flags. Expanding a node also expands its
 * ancestors. Selecting a node, or expanding one whose only child is the shared placeholder, calls
 * the overridable LoadChildren.
 */
using System.Collections.ObjectModel;

using WpfInventory.Common.Infrastructure;
namespace WpfInventory.Views.Navig
{
	public class TreeViewItemVM : ObservableObject
	{
		readonly ObservableCollection<TreeViewItemVM> _children;
		readonly TreeViewItemVM _parent;
		bool _isExpanded;
		bool _isSelected;
		bool _iscollapsed;
		bool _Focusable = false;

		/// <summary>
		/// Shared placeholder instance; a node whose only child is this one is treated as not yet
		/// loaded.
		/// </summary>
		public static readonly TreeViewItemVM DummyChild = new TreeViewItemVM();

		protected TreeViewItemVM(TreeViewItemVM parent, bool lazyLoadChildren)
		{
			_parent = parent;

			_children = new ObservableCollection<TreeViewItemVM>();
		}


		TreeViewItemVM() { }

		public override void AnmeldenAnCommands()
		{

		}

		public ObservableCollection<TreeViewItemVM> Children
		{
			get { return _children; }
		}

		public bool HasDummyChild
		{
			get { return this.Children.Count == 1 && this.Children[0] == DummyChild; }
		}

		/// <summary>
		/// Each set walks up the parent chain, expanding ancestors. Every set, including one to
		/// false, removes the placeholder and loads children if it is present.
		/// </summary>
		public bool IsExpanded
		{
			get { return _isExpanded; }
			set
			{
				if (value != _isExpanded)
				{
					_isExpanded = value;
					RaisePropertyChanged("IsExpanded");
				}

				if (_isExpanded && _parent != null)
					_parent.IsExpanded = true;

				if (this.HasDummyChild)
				{
					this.Children.Remove(DummyChild);
					this.LoadChildren();
				}
			}
		}

		public bool IsCollapsed
		{
			get { return _iscollapsed; }
			set
			{
				_iscollapsed = value;
				RaisePropertyChanged("IsCollapsed");
			}
		}

		public bool Focusable
		{
			get { return _Focusable; }
			set
			{
				_Focusable = value;
				RaisePropertyChanged("Focusable");
			}
		}

		/// <summary>
		/// LoadChildren runs before the flag changes and before the notification. This happens only
		/// on a change from false to true, so deselecting never reloads.
		/// </summary>
		public bool IsSelected
		{
			get { return _isSelected; }
			set
			{
				if (value != _isSelected)
				{

					if (_isSelected == false)
					{
						this.LoadChildren();
					}

					_isSelected = value;
					RaisePropertyChanged("IsSelected");
				}
			}
		}

		public virtual void LoadChildren()
		{
		}

		public TreeViewItemVM Parent
		{
			get { return _parent; }
		}
	}
}
