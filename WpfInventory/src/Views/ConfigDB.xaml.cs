/*
 * A WPF dialog for editing the database connection settings held in the config object of a
 * ConfigDBVM. MapConfigToDP copies config values into the window's dependency properties, path
 * text boxes and password boxes. The user can then edit them or browse for the two database files,
 * and OK writes the path and password controls back to config and copies config.SV into a static
 * before closing with true. Cancel closes with false, and the demo button fills in an API token
 * and address and marks the view model as a demo connection. Every handler that touches config
 * casts DataContext to ConfigDBVM, so the DataContext must be set to one before MapConfigToDP or
 * any button is used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for ConfigDB.xaml
    /// </summary>
    public partial class ConfigDB : Window
    {
        /// <summary>
        /// Each dependency property defaults to a literal string echoing its own name, which is
        /// what a binding shows until MapConfigToDP or a file pick assigns a value; MapConfigToDP
        /// does not assign DBConfigPort.
        /// </summary>
        public static readonly DependencyProperty DBConfigPortProperty = DependencyProperty.Register("DBConfigPort", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigPortProperty"));
        public string DBConfigPort
        {
            get { return (string)GetValue(DBConfigPortProperty); }
            set { SetValue(DBConfigPortProperty, value); }
        }
        public static readonly DependencyProperty DBConfigServerProperty = DependencyProperty.Register("DBConfigServer", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigServerProperty"));
        public string DBConfigServer
        {
            get { return (string)GetValue(DBConfigServerProperty); }
            set { SetValue(DBConfigServerProperty, value); }
        }
        public static readonly DependencyProperty DBConfigDBProperty = DependencyProperty.Register("DBConfigDB", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigDBProperty"));
        public string DBConfigDB
        {
            get { return (string)GetValue(DBConfigDBProperty); }
            set { SetValue(DBConfigDBProperty, value); }
        }
        public static readonly DependencyProperty DBConfigSchemaProperty = DependencyProperty.Register("DBConfigSchema", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigSchema"));
        public string DBConfigSchema
        {
            get { return (string)GetValue(DBConfigSchemaProperty); }
            set { SetValue(DBConfigSchemaProperty, value); }
        }
        public static readonly DependencyProperty DBConfigINVDBProperty = DependencyProperty.Register("DBConfigINVDB", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigINVDB"));
        public string DBConfigINVDB
        {
            get { return (string)GetValue(DBConfigINVDBProperty); }
            set { SetValue(DBConfigINVDBProperty, value); }
        }
        public static readonly DependencyProperty DBConfigDBNameProperty = DependencyProperty.Register("DBConfigDBName", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigDBName"));
        public string DBConfigDBName
        {
            get { return (string)GetValue(DBConfigDBNameProperty); }
            set { SetValue(DBConfigDBNameProperty, value); }
        }
        public static readonly DependencyProperty DBConfigUserProperty = DependencyProperty.Register("DBConfigUser", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigUserProperty"));
        public string DBConfigUser
        {
            get { return (string)GetValue(DBConfigUserProperty); }
            set { SetValue(DBConfigUserProperty, value); }
        }
        /// <summary>
        /// Shared by every ConfigDB instance and created once with the type, so RndStringID draws
        /// from one sequence per process.
        /// </summary>
        static Random random = new Random();
        public static readonly DependencyProperty DBConfigNetzwerkPfadSchildProperty = DependencyProperty.Register("DBConfigNetzwerkPfadSchild", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigNetzwerkPfadSchild"));
        public string DBConfigNetzwerkPfadSchild
        {
            get { return (string)GetValue(DBConfigNetzwerkPfadSchildProperty); }
            set { SetValue(DBConfigNetzwerkPfadSchildProperty, value); }
        }
        public static readonly DependencyProperty DBConfigNetzwerkPfadInvProperty = DependencyProperty.Register("DBConfigNetzwerkPfadInv", typeof(string), typeof(ConfigDB), new PropertyMetadata("DBConfigNetzwerkPfadInvProperty"));
        public string DBConfigNetzwerkPfadInv
        {
            get { return (string)GetValue(DBConfigNetzwerkPfadInvProperty); }
            set { SetValue(DBConfigNetzwerkPfadInvProperty, value); }
        }
        public ConfigDB()
        {
            InitializeComponent();
        }
        public void MapConfigToDP()
        {
            // Each line recasts DataContext, so a null DataContext throws NullReferenceException
            // and one of another type throws InvalidCastException on the first line, before
            // anything is copied.
            DBConfigUser = ((ConfigDBVM)DataContext).config.Benutzer;
            DBConfigDB = ((ConfigDBVM)DataContext).config.Netzwerkpfad;
            DBConfigDBName = ((ConfigDBVM)DataContext).config.Datenbank;
            DBConfigINVDB = ((ConfigDBVM)DataContext).config.conASVInventoryDBName;
            DBConfigSchema = ((ConfigDBVM)DataContext).config.Schema;
            DBConfigServer = ((ConfigDBVM)DataContext).config.Server;
            DBConfigNetzwerkPfadSchild = ((ConfigDBVM)DataContext).config.NetzwerkpfadSchild;
            // The two path text boxes are also written directly, and Button_Click_OK reads the
            // paths back from these boxes rather than from the dependency properties.
            tbSchild.Text = DBConfigNetzwerkPfadSchild;
            DBConfigNetzwerkPfadInv = ((ConfigDBVM)DataContext).config.NetzwerkpfadInventory;
            tbSchildInv.Text = DBConfigNetzwerkPfadInv;
            // PasswordBox.Password is not a dependency property and cannot be bound, so both
            // passwords are pushed in here and read back by hand on OK.
            pwbox.Password = ((ConfigDBVM)DataContext).config.Passwort;
            pwboxinv.Password = ((ConfigDBVM)DataContext).config.pgPasswortInv;
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // For a window shown with ShowDialog, setting DialogResult closes it and makes
            // ShowDialog return false; this handler writes nothing to config.
            DialogResult = false;
        }
        private void Button_Click_OK(object sender, RoutedEventArgs e)
        {
            ((ConfigDBVM)DataContext).config.NetzwerkpfadSchild = this.tbSchild.Text;
            ((ConfigDBVM)DataContext).config.NetzwerkpfadInventory = this.tbSchildInv.Text;
            ((ConfigDBVM)DataContext).config.Passwort = this.pwbox.Password;
            ((ConfigDBVM)DataContext).config.pgPasswortInv = this.pwboxinv.Password;
            // The Schulverwaltung field edits the dialog's copy; the save and the start read the static.
            InventoryBibliothek.ConfigurationDatabase.Schulverwaltung = ((ConfigDBVM)DataContext).config.SV;
            // Set last so that config is already updated when ShowDialog returns true.
            this.DialogResult = true;
        }
        private void Button_Click_Demo(object sender, RoutedEventArgs e)
        {
            ((ConfigDBVM)DataContext).config.APIToken = "DemoI" + RndStringID(5);
            ((ConfigDBVM)DataContext).config.APIURI = "https://demo-api.example:7178";
            ((ConfigDBVM)DataContext).config.isAPIASV = false;
            ((ConfigDBVM)DataContext).isDemoConnection = true;
            // Closes with true like OK but copies none of the text boxes, passwords or SV into
            // config, so a true result can come from either button; isDemoConnection marks the
            // demo case.
            DialogResult = true;
        }
        public static string RndStringID(int length)
        {
            // Each of the length positions picks one of the 32 alphabet characters with
            // random.Next(32), so length 5 gives 32^5 = 33,554,432 possible suffixes; length 0
            // yields an empty string and a negative length throws from Enumerable.Repeat.
            return new string(Enumerable.Repeat("0123456789ABCDEFGHJKLMNPRSTUWXYZ", length)
              .Select(s => s[random.Next(s.Length)]).ToArray());

          
        }
        /// <summary>
        /// Collector filled by FindVisualChild; it must hold a fresh list before each search, which
        /// GetConfigfromSearcherFolder provides.
        /// </summary>
        List<DependencyObject> ldo;
        void GetConfigfromSearcherFolder()
        {
            ldo = new List<DependencyObject>();
            FindVisualChild<DBConfig.SearcherFolder>(this);
            // Paths are copied only when exactly two SearcherFolder controls are found: the first
            // in depth-first visual-tree order becomes the Schild path and the second the
            // Inventory path; any other count leaves config unchanged.
            if (ldo.Count == 2)
            {
                ((ConfigDBVM)DataContext).config.NetzwerkpfadSchild = ((DBConfig.SearcherFolder)ldo[0]).Textdp;
                ((ConfigDBVM)DataContext).config.NetzwerkpfadInventory = ((DBConfig.SearcherFolder)ldo[1]).Textdp;
            }
        }
        public List<Control> AllChildren(DependencyObject parent)
        {
            var _List = new List<Control>();
            // Recurses into every child, including matched TextBoxes and PasswordBoxes, so
            // controls nested inside them are collected too; results come in depth-first
            // pre-order, and a leaf returns an empty list.
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                var _Child = VisualTreeHelper.GetChild(parent, i);
                if (_Child is TextBox || _Child is PasswordBox)
                {
                    _List.Add(_Child as Control);
                }
                _List.AddRange(AllChildren(_Child));
            }
            return _List;

        }
        private childItem FindVisualChild<childItem>(DependencyObject obj)
            where childItem : DependencyObject
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(obj); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(obj, i);

                // A match is added to ldo and not searched further, so a SearcherFolder nested
                // inside another is not collected.
                if (child != null && child is childItem)
                {

                    ldo.Add((childItem)child);

                }
                else
                {
                    // The matches come back through ldo; no path in this method returns a found
                    // child, so the return value ends as null.
                    childItem childOfChild = FindVisualChild<childItem>(child);

                    if (childOfChild != null)

                        return childOfChild;

                }

            }

            return null;
        }
        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            // The using block disposes the WinForms dialog; cancelling it leaves the property and
            // the text box untouched.
            using (System.Windows.Forms.OpenFileDialog ofd = new System.Windows.Forms.OpenFileDialog())
            {
                ofd.CheckFileExists = true;
                ofd.CheckPathExists = true;
                ofd.Title = "Wählen Sie die Datenbank Schild.mdb";

                if (ofd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    DBConfigNetzwerkPfadSchild = ofd.FileName;
                    // With a binding on the property, UpdateSource pushes the new path to its
                    // source; without one, the path is copied into tbSchild, the box
                    // Button_Click_OK reads.
                    var bindingExpression = BindingOperations.GetBindingExpression(this, DBConfigNetzwerkPfadSchildProperty);
                    if (bindingExpression != null)
                    {
                        bindingExpression.UpdateSource();
                    }
                    else
                        this.tbSchild.Text = DBConfigNetzwerkPfadSchild;
                }
            }
        }

        private void Button_Click_2(object sender, RoutedEventArgs e)
        {
            using (System.Windows.Forms.OpenFileDialog ofd = new System.Windows.Forms.OpenFileDialog())
            {
                ofd.CheckFileExists = true;
                ofd.CheckPathExists = true;
                ofd.Title = "Wählen Sie die Datenbank Inventory.mdb";

                if (ofd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    DBConfigNetzwerkPfadInv = ofd.FileName;
                    // FrameworkElement.GetBindingExpression gives the same result here as the
                    // BindingOperations call in Button_Click_1; the fallback writes tbSchildInv
                    // instead.
                    var bindingExpression = this.GetBindingExpression(DBConfigNetzwerkPfadInvProperty);
                    if (bindingExpression != null)
                    {
                        bindingExpression.UpdateSource();
                    }
                    else
                        this.tbSchildInv.Text = DBConfigNetzwerkPfadInv;
                }
            }
        }

        private void myWin_KeyUp(object sender, KeyEventArgs e)
        {
            // KeyUp bubbles up from the focused control, so F1 pressed anywhere in the window
            // reaches this handler unless a child marks it handled, and the help page opens in the
            // system's default handler.
            if (e.Key == Key.F1)
            {
                System.Diagnostics.Process.Start("http://help.example/doku.php?id=datenbankverbindung");
            }
        }
    }
}
