using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Forms;

namespace WpfInventory.Views.DBConfig
{
	/// <summary>
	/// Interaktionslogik für SearcherFolder.xaml
	/// </summary>
	public partial class SearcherFolder : System.Windows.Controls.UserControl
	{
		#region DependencyProperties

		/// <summary>
		/// The property is registered as "Textdp", which the CLR wrapper below must match for
		/// bindings to work.
		/// </summary>
		public static DependencyProperty TextProperty = DependencyProperty.Register("Textdp", typeof(string), typeof(SearcherFolder),
			new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

		public string Textdp
		{
			get {return GetValue(TextProperty) as string; }
			set {SetValue(TextProperty, value); }
		}
		public static DependencyProperty DescriptionProperty = DependencyProperty.Register("Descriptiondp", typeof(string), typeof(SearcherFolder),
			new PropertyMetadata(null));

		public string Descriptiondp
		{
			get { return GetValue(DescriptionProperty) as string; }
			set { SetValue(DescriptionProperty, value); }
		}

		#endregion
		public SearcherFolder()
		{
			InitializeComponent();
		}
		/// <summary>
		/// Despite the control's name, this picks a file, and the file must already exist.
		/// </summary>
		private void Button_Click(object sender, RoutedEventArgs e)
		{
			
			using (OpenFileDialog fbd = new OpenFileDialog())
			{
				#region 
				fbd.CheckFileExists = true;
				fbd.CheckPathExists = true;
				fbd.Title = Descriptiondp;

				// On cancel Textdp keeps its previous value.
				if (fbd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
                    // Looks up a field on System.String, so the result is always null and is not
                    // used.
                    DependencyProperty bmsps = GetDependencyPropertyByName(typeof(string), "DBConfigNetzwerkPfadSchildProperty");
					Textdp = fbd.FileName;

                    // Der Code hat zwar die Daten geschrieben aber die Textbox auf der Seite wurde nicht aktualisiert.
                    // So muss das aktualisiert werden:
                    BindingExpression be = GetBindingExpression(TextProperty);
                    be?.UpdateSource();
                }
                #endregion
            }
        }
        /// <summary>
        /// Returns the dependency property declared in the specified DependencyObject type by the specified string name. 
        /// Could be used to check whether a property is defined by a class and get the property object for binding.
        /// </summary>
        /// <param name="dependencyObjectType">Type derivering from DependencyObject</param>
        /// <param name="dpName">Name of the dependency property</param>
        /// <returns></returns>
        public static DependencyProperty GetDependencyPropertyByName(Type dependencyObjectType, string dpName)
        {
            DependencyProperty dp = null;

            // Only public static fields are found, including inherited ones through
            // FlattenHierarchy.
            var fieldInfo = dependencyObjectType.GetField(
                    dpName,
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.Static |
                    System.Reflection.BindingFlags.FlattenHierarchy);

            // Returns null when the field is missing or holds something other than a
            // DependencyProperty.
            if (fieldInfo != null)
                dp = fieldInfo.GetValue(null) as DependencyProperty;

            return dp;
        }
    }
}
