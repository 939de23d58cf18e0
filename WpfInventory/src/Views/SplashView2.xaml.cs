/*
 * Splash window shown during start-up. It shows a version label and logs it, then exposes a
 * progress bar that other code advances through ProgressBarMakeOneStep. It also watches a key
 * sequence that turns on the public WriteLogFile flag, for callers to read.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using System.Reflection;
using log4net;

using System;
using System.Windows.Media.Effects;
using log4net.Config;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für SplashView2.xaml
    /// </summary>
    public partial class SplashView2 : Window
    {
        #region Constructor
        public SplashView2()
        {
            InitializeComponent();
            System.Reflection.AssemblyName assemblyName = System.Reflection.AssemblyName.GetAssemblyName(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Inventory.exe"));
            Version version = assemblyName.Version;
            // The label shows this fixed text, and the same text is what gets logged a few lines
            // below.
            lblVersion.Content = "4.0.8.4  9/2026";
            
            
            progressbarSplash.Minimum = 0;
            // Callers are expected to pass step values between 0 and 50; the bar reaches full at
            // 50.
            progressbarSplash.Maximum = 50;
            progressbarSplash.Value = 0;

            // Delegates
            updatePbDelegate2 = new UpdateProgressBarSplashDelegate(progressbarSplash.SetValue);

            log.Info("Inventory Version-"+ lblVersion.Content);
        }

        #endregion

        #region Method
        /// <summary>
        /// Sets the bar to an absolute value (zaehlerstand), not an increment, and shows the
        /// optional action text beneath it.
        /// </summary>
        public void ProgressBarMakeOneStep(double zaehlerstand, string actionsbezeichnung = "")
        {
            try
            {
                if (updatePbDelegate2 != null)
                {
                    // The value is set through the window's Dispatcher at Background priority, so
                    // the bar can be driven from code running outside the UI thread.
                    this.Dispatcher.Invoke(updatePbDelegate2,
                                            DispatcherPriority.Background,
                                            new object[] { ProgressBar.ValueProperty, zaehlerstand });
                    // The comment text is written only when the delegate exists, together with the
                    // bar update.
                    lblComment.Content = actionsbezeichnung;
                }
            }
            catch (Exception)
            {
            }
        }

        


        #region Event Methods
        /// <summary>
        /// Counts how far the Y, Y, X, X key sequence has progressed; values run from 0 to 4.
        /// </summary>
        private int hashCounter;
        public bool WriteLogFile = false;
        /// <summary>
        /// Pressing Y, Y, X, X in order sets WriteLogFile on the second Y. After the fourth key the
        /// counter stays at 4, so every later key just sets the flag again. Any key that breaks the
        /// order resets the counter to 0. For example, Y Y Z leaves the flag true but puts the
        /// counter back at 0.
        /// </summary>
        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Y && hashCounter == 0)
            {
                hashCounter++; return;
            }
            if (e.Key == Key.Y && hashCounter == 1)
            {
                WriteLogFile = true;
                hashCounter++; return;
            }
            if (e.Key == Key.X && hashCounter == 2)
            {
                hashCounter++; return;
            }
            if (e.Key == Key.X && hashCounter == 3)
            {
                hashCounter++; return;
            }
            if (hashCounter == 4)
            {
                WriteLogFile = true;
                return;
            }
            hashCounter = 0;
        }

        #endregion

        #region Delegates
        // Define a delegate
        private delegate void UpdateProgressBarSplashDelegate(
            DependencyProperty dp, Object value);

        private UpdateProgressBarSplashDelegate updatePbDelegate2;

        #endregion

        #region Logging

        /// <summary>
        /// One logger per declaring class, shared by every instance of the window.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #endregion
        #endregion
    }
}
