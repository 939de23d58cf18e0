/*
 * A user control that exposes one string dependency property, Server, which binds two-way by
 * default so edits in the control flow back to the bound source.
 */
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views.DBConfig
{
	/// <summary>
	/// Interaktionslogik für ServerConfig.xaml
	/// </summary>
	public partial class ServerConfig : UserControl
	{
		#region DependencyProperties
		/// <summary>
		/// Registered under the name "Server", which matches the wrapper property, so XAML bindings
		/// and SetValue calls reach the same value; the default is null.
		/// </summary>
		public static DependencyProperty ServerProperty = DependencyProperty.Register("Server", typeof(string), typeof(ServerConfig),
			new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

		public string Server
		{
			get { return GetValue(ServerProperty) as string; }
			set { SetValue(ServerProperty, value); }
		}
		#endregion
		public ServerConfig()

		{
			InitializeComponent();
		}
	}

}
