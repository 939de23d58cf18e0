/*
 * Downloads an update installer into a chosen or default folder and then starts it, using one
 * button for two steps. The first click asks for a folder, starts an asynchronous WebClient
 * download and disables the button. The completion handler checks the file, sets downloadReady on
 * success and relabels the button. The second click prepares the inventory update through the
 * configuration database held by the DownloadDialogVM set as DataContext, starts the downloaded
 * file and closes the window. DownloadDialogVM builds the info text shown in the dialog.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Navigation;
using System.Windows.Media.TextFormatting;
using System.Security.Cryptography.X509Certificates;
using System.Net.Mail;
using ExtendedGrid;
using InventoryBibliothek;
using WpfInventory.Common.Infrastructure;


namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für DownloadDialog.xaml
    /// </summary>
    public partial class DownloadDialog : Window
    {

       
        /// <summary>
        /// Switches the download button between its download step and its install step; only the
        /// completion handler sets it, after a file larger than 10 bytes has arrived.
        /// </summary>
        private bool downloadReady = false;
        /// <summary>
        /// Default target folder and file under the common application data folder; both are
        /// replaced when the user picks a folder in the browser dialog.
        /// </summary>
        private string savePathDL = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Elnonix";
        private string savePathDLWithFile = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Elnonix\\InventoryUpdate.exe";
        /// <summary>
        /// Public flag set once the install step has called PrepareInventoryUpdate, so the code
        /// that opened the dialog can read it after the dialog closes.
        /// </summary>
        public bool downloadactionDone = false;
        /// <summary>
        /// Counts progress events, not bytes; the progress handler shows this count on the bar.
        /// </summary>
        private int counterDL = 0;

    
        public DownloadDialog()
        {
            InitializeComponent();
            try
            {
                // Removes an installer left at the default path by an earlier run, so the later
                // size check sees only a fresh file; any exception, such as a missing folder, is
                // ignored.
                File.Delete(savePathDLWithFile);
            }
            catch (Exception)
            {
            }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            execButtonDL();

        }

            private void execButtonDL()
        {
            if (downloadReady == false)
            {
                // Stays disabled until the completion handler enables it again, so a second
                // download can't be started meanwhile.
                btnDownload.IsEnabled = false;

                using (System.Windows.Forms.FolderBrowserDialog folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog())
                {
                    folderBrowserDialog.Description = "Bitte wählen Sie den Speicherort für das Update aus.\nAbbrechen für Standardpfad.";

                    // Cancel keeps the default folder and file path.
                    if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        savePathDL = folderBrowserDialog.SelectedPath;
                        savePathDLWithFile = folderBrowserDialog.SelectedPath + "\\InventoryUpdate.exe";
                    }
                }

                // Makes sure the target folder exists before the download writes into it.
                Directory.CreateDirectory(savePathDL);


                // Upper bound for the event count set in the progress handler; the completion
                // handler sets the bar to this same value.
                ProgressBarDD.Maximum = 13838;

                using (WebClient wc = new WebClient())
                {
                    wc.DownloadProgressChanged += Client_DownloadProgressChanged;
                    wc.DownloadFileCompleted += Client_DownloadFileCompleted;
                    Uri url = new Uri("https://downloads.example/files/InventoryUpdate.exe");
                    // Returns at once; progress and completion are reported later through the two
                    // handlers attached above.
                    wc.DownloadFileAsync(url, savePathDLWithFile);
                }

            }
            else
            {


                UpdateInventory updateObj = new UpdateInventory();
                // Requires DataContext to be a DownloadDialogVM, otherwise the cast throws.
                updateObj.PrepareInventoryUpdate(((DownloadDialogVM)this.DataContext)._configDB);
                downloadactionDone = true;

                // The installer is started only if the file exists and is not empty; otherwise the
                // dialog stays open.
                if (File.Exists(savePathDLWithFile) && new FileInfo(savePathDLWithFile).Length > 0)
                {
                    Process.Start(savePathDLWithFile);
                    this.Close();
                }

            }
        }


        private void Client_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
        {
            ProgressBarDD.Value = 13838;

            btnDownload.IsEnabled = true;
            // Success needs no error, no cancellation and an existing file; any other outcome
            // labels the button as an error and leaves downloadReady false, so the next click
            // downloads again.
            if (e.Error == null && !e.Cancelled && File.Exists(savePathDLWithFile))
            {
                FileInfo f = new FileInfo(savePathDLWithFile);

                long s1 = f.Length;

                // A file of 10 bytes or less counts as a failed download.
                if (s1 > 10)
                {
                    ((DownloadDialogVM)this.DataContext).UpdateInfoText = "\nUpdate erfolgreich heruntergeladen!\nSpeicherpfad:\n" + savePathDL + "\\InventoryUpdate.exe";
                    downloadReady = true;
                    btnDownload.Content = "Installieren";
                }
                else
                {
                    downloadReady = false;
                    btnDownload.Content = "Fehler Download";
                }
            }
            else
            {
                downloadReady = false;
                btnDownload.Content = "Fehler Download";
            }
        }


        private void Client_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            counterDL++;
            ProgressBarDD.Value = counterDL;

            ProgressBarDD.UpdateLayout();
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                // Opens the link target with the shell's default handler; a failure is swallowed
                // and the event then stays unhandled.
                Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri));
                e.Handled = true;
            }
            catch (Exception )
            {
            }
        }


    }

    public class DownloadDialogVM : ObservableObject
    {
        private List<string> UpdateInfoList;

        private string _UpdateInfoText;

        public ConfigurationDatabase _configDB { get; set; }


    /// <summary>
    /// Builds the info text. With a list, it is a header followed by each entry on its own line,
    /// and an empty list gives only the header. With null, it is a fixed message saying the
    /// download holds the latest version.
    /// </summary>
    public DownloadDialogVM(List<string> listr, ConfigurationDatabase cd)
    {
            _configDB = cd;
            if (listr != null)
            {
                UpdateInfoList = listr;
                string line5 = "Updateinformationen:\n";
                foreach (string s in UpdateInfoList)
                {
                    line5 = line5 + System.Environment.NewLine + s;
                }

                UpdateInfoText = line5;
            }
            else
            {
                UpdateInfoText = "Der Download beinhaltet die letzte aktuelle Version!";
            }
            

        }

        public string UpdateInfoText
        {
            get
            {
                return _UpdateInfoText;
            }
            set
            {
                _UpdateInfoText = value;
                RaisePropertyChanged("UpdateInfoText");
            }
        }

        public override void AnmeldenAnCommands()
        {
        }
    }
}
