/*
 * Drives a progress bar in two steps: ProgressBarSetStartValues resets it to the range 0 to
 * maxValue and binds the setter delegate, and only after that does ProgressBarMakeOneStep push
 * values through the dispatcher.
 */
using log4net;
using System;
using System.Windows.Controls;
using System.Windows.Threading;
namespace WpfInventory.Views
{
    public partial class Commands : UserControl
    {
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private delegate void UpdateProgressBarDelegate(System.Windows.DependencyProperty dp, Object value);
        /// <summary>
        /// Stays null until ProgressBarSetStartValues runs, so any step called before setup does
        /// nothing.
        /// </summary>
        private UpdateProgressBarDelegate updatePbDelegate2;

        public Commands()
        {
            InitializeComponent();
        }
        #region Progress bar
        public void ProgressBarSetStartValues(double maxValue)
        {
            ProgressBar2.Minimum = 0;
            ProgressBar2.Maximum = maxValue;
            ProgressBar2.Value = 0;
            updatePbDelegate2 = new UpdateProgressBarDelegate(ProgressBar2.SetValue);
        }
        public void ProgressBarMakeOneStep(double value)
        {
            try
            {
                if (updatePbDelegate2 != null)
                {
                    ProgressBar2.UpdateLayout();
                    // Invoke is synchronous at Background priority, and the value is absolute
                    // rather than an increment, so passing 40 with maxValue 100 fills 40% of the
                    // bar.
                    Dispatcher.Invoke(updatePbDelegate2,
                          DispatcherPriority.Background,
                          new object[] { ProgressBar.ValueProperty, value });
                }
            }
            catch (System.Exception ex)
            {
                // Errors are logged and swallowed, so they never reach the caller.
                log.Error("ProgressBarMakeOneStep:", ex);
            }
        }
        #endregion
    }
}
