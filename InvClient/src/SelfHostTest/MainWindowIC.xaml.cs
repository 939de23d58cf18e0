/*
 * Window that uploads a chosen file to the service in 50000-byte fragments, shows the details of a
 * file picked from a list, and keeps a download folder in user settings. The upload runs on the UI
 * thread. SetFileContainer loads the file once into _merkerFileUL, sends each fragment over one
 * client, and posts progress-bar updates through the Dispatcher. MainWindowICVM, set as
 * DataContext, holds the file list and mirrors the selected item, raising change notifications for
 * the bindings.
 */
using InvClient;
using InvClient.ServiceReference2;
using WpfInventory.Common.Infrastructure;
using log4net;

using ServerEntities;

using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;


using System.Security.Cryptography;

using Microsoft.Win32;
using System.Windows.Forms;
using DialogResult = System.Windows.Forms.DialogResult;
using System.ServiceModel;
using log4net.Repository.Hierarchy;
using log4net.Appender;
using System.Windows.Threading;

using log4net.Core;
using log4net.Layout;
using System.Net.Http.Headers;
using System.Management;

namespace SelfHostTest
{
    /// <summary>
    /// Interaktionslogik für MainWindowIC.xaml
    /// </summary>
    public partial class MainWindowIC : Window
    {
        /// <summary>
        /// Fragment size for this window's uploads, separate from the 30000 bytes GetFileContainer
        /// uses.
        /// </summary>
        const int _blocksize = 50000;
        /// <summary>
        /// Holds the whole file being uploaded, with its hash. SetFileContainer fills it when it is
        /// null; the upload button empties it before each file.
        /// </summary>
        private FileContainer _merkerFileUL = null;

        public MainWindowIC()
        {
            InitializeComponent();
            try
            {
                this.DataContext = new MainWindowICVM();
            }
            catch (Exception x)
            {
                System.Windows.Forms.MessageBox.Show(x.Message);
            }
            // Restores the folder last saved by Button_Click_DLFolder.
            this.tbxDLPath.Text = InvClient.Properties.Settings.Default.SourceFilePath;
        }

        private AvailableFiles _selItem = null;
        public AvailableFiles lbxSelectedItem
        {
            get
            {
                return _selItem;
            }
            set
            {
                _selItem = value;
            }
        }

        private bool _downloadFertig = false;
        public bool DownloadFertig
        {
            get
            {
                return _downloadFertig;
            }
            set
            {
                _downloadFertig = value;
            }
        }


        #region Bearbeiten

        private void DownloadFile(string filename, string destinationFolder)
        {
        }

        /// <summary>
        /// Sends the chosen file to the service (SetFileContainer). A new file is read each time.
        /// </summary>
        private void Button_Click_UploadToServer(object sender, RoutedEventArgs e)
        {
            using (var ofd = new System.Windows.Forms.OpenFileDialog())
            {
                if (ofd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    _merkerFileUL = null;
                    // The full path is split because SetFileContainer combines folder and name
                    // again to read the file.
                    SetFileContainer(Path.GetDirectoryName(ofd.FileName), Path.GetFileName(ofd.FileName));
                }
            }
        }

        /// <summary>
        /// _merkerFileUL must be null for the file at filePath to be read; otherwise its kept bytes
        /// and hash are sent.
        /// </summary>
        public void SetFileContainer(string filePath, string fileName)
        {
            int blocksInt;
            ServerEntities.FileHandling serverpath = new ServerEntities.FileHandling(filePath);
            using (Service1Client clientSvr = new Service1Client())
            {

                if (_merkerFileUL == null)
                {
                    _merkerFileUL = new FileContainer();
                    _merkerFileUL.Identification = "asdfasd234";
                    _merkerFileUL.DataContainer = File.ReadAllBytes(Path.Combine(filePath, fileName));

                    using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
                    {
                        _merkerFileUL.Hash = Convert.ToBase64String(sha1.ComputeHash(_merkerFileUL.DataContainer));
                    }
                };
                // For 120000 bytes, 120000 / 50000 is integer division giving 2 and the remainder
                // is 20000, so 3 fragments go out: two of 50000 bytes and a last one of 20000.
                int lengthArr = _merkerFileUL.DataContainer.Length;
                double blocks = lengthArr / _blocksize;
                int lastblockSize = lengthArr % _blocksize;
                blocksInt = (int)blocks + 1;
                // The progress bar is only touched through the Dispatcher, and its maximum is set
                // to the fragment count first.
                Action actInit = delegate ()
                {
                    pgStatusDL.Maximum = blocksInt;
                };
                this.Dispatcher.BeginInvoke(actInit);
                for (int i = 0; i < blocksInt; i++)
                {
                    FileContainer fileContainer = new FileContainer();
                    // Every fragment uses Take(_blocksize). Take stops at the end of the array, so
                    // the last one holds only the remainder, which LastBlockSize also reports.
                    byte[] partBlock = _merkerFileUL.DataContainer.Skip(i * _blocksize).Take(_blocksize).ToArray();

                    fileContainer.DataContainer = partBlock;
                    fileContainer.PaketCounter = i;
                    fileContainer.PaketCounterMax = blocksInt;
                    fileContainer.LastBlockSize = lastblockSize;
                    fileContainer.Filename = fileName;
                    fileContainer.Identification = _merkerFileUL.Identification;
                    fileContainer.Hash = _merkerFileUL.Hash;

                    // Each fragment goes with a new, empty ClientIdentification.
                    ClientIdentification ci = new ClientIdentification();
                    // A rejected fragment shows a message, but the loop goes on sending the rest.
                    if (!clientSvr.SetUploadFile(ci, fileContainer))
                    {
                        System.Windows.Forms.MessageBox.Show("Die Datei ist schon vorhanden oder anderer Fehler!");
                    }
                    Action act = delegate ()
                    {
                        pgStatusDL.Value = i;
                        pgStatusDL.UpdateLayout();
                    };
                    this.Dispatcher.BeginInvoke(act);
                    // DoEvents pumps pending window messages between fragments, since this loop
                    // blocks the UI thread that runs the click handler.
                    System.Windows.Forms.Application.DoEvents();
                }


            }
            // Called after the client is closed; the handler ignores its arguments, so nulls are
            // passed.
            Button_Click_RefreshView(null, null);

        }

        private void Button_Click_Download(object sender, RoutedEventArgs e)
        {
            if (lbxSelectedItem != null && !string.IsNullOrEmpty(tbxDLPath.Text))
            {
                if (Directory.Exists(tbxDLPath.Text))
                {
                    // The folder text is copied here because the TextBox may only be read on the
                    // UI thread, while the lambda runs on a pool thread. The task is not awaited,
                    // so the handler returns at once.
                    string pfad = tbxDLPath.Text;
                    var t = Task.Run(() => DownloadFile(lbxSelectedItem.Filename, pfad));
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Downloadpfad existiert nicht!");
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Downloadpfad einstellen und bitte Datei auswählen!");
            }

        }

        #endregion

        #region Events
        private void myListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            lbxSelectedItem = (AvailableFiles)myListBox.SelectedItem;
            // The same item is handed to the view model so its bindings and SetVisibilityVoting
            // follow the selection.
            if (lbxSelectedItem != null)
            {
                tbxDatum.Text = lbxSelectedItem.Datum.ToShortDateString();
                tbxFilename.Text = lbxSelectedItem.Filename;
                tbxTitel.Text = lbxSelectedItem.Bemerkung;

                (this.DataContext as MainWindowICVM).lbxSelectedItem = lbxSelectedItem;

                int intSize = 0;
                // A Size that doesn't parse leaves 0. The division is integer, so "2500000" shows
                // as 2 whole megabytes of 1000000 bytes.
                int.TryParse(lbxSelectedItem.Size, out intSize);
                tbxFileSize.Text = (intSize / 1000000).ToString();

            }
        }

        private void Button_Click_DLFolder(object sender, RoutedEventArgs e)
        {
            using (var fbd = new FolderBrowserDialog())
            {
                fbd.Description = "Wählen Sie die einen Ordner für den Download aus!";
                DialogResult result = fbd.ShowDialog();

                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    tbxDLPath.Text = fbd.SelectedPath;
                    // Saved in user scope so the constructor restores it on the next start.
                    InvClient.Properties.Settings.Default.SourceFilePath = tbxDLPath.Text;
                    InvClient.Properties.Settings.Default.Save();
                }
            }
        }

        private void Button_Click_RefreshView(object sender, RoutedEventArgs e)
        {
        }


        #endregion

    }

    /// <summary>
    /// View model bound as the window's DataContext: a replaceable file list and the selected file,
    /// each raising PropertyChanged when set.
    /// </summary>
    public class MainWindowICVM : ObservableObject
    {
        public MainWindowICVM()
        {
        }

        private System.Collections.ObjectModel.ObservableCollection<ServerEntities.AvailableFiles> _listFiles;

        public System.Collections.ObjectModel.ObservableCollection<ServerEntities.AvailableFiles> ListFiles
        {
            get { return _listFiles; }
            set
            {
                _listFiles = value;
                RaisePropertyChanged("ListFiles");
            }
        }

        private AvailableFiles _af = null;

        public AvailableFiles lbxSelectedItem
        {
            get { return _af; }
            set
            {
                _af = value;
                RaisePropertyChanged("lbxSelectedItem");
                // Runs after the notification, so SetVisibilityVoting sees the new item.
                this.SetVisibilityVoting();
            }
        }

        private void SetVisibilityVoting()
        {
        }
    }

}
