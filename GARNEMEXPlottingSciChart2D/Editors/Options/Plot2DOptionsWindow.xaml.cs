using System;
using System.ComponentModel;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Options
{
    /// <summary>
    /// Interaction logic for Plot2DOptionsWindow.xaml
    /// </summary>
    public partial class Plot2DOptionsWindow
    {
        /// <summary>
        /// We may be exiting, so let us know if we are trying to close or not.
        /// </summary>
        private bool _actuallyClose;


        public Plot2DOptionsWindow()
        {
            InitializeComponent();
            // Application.Exit is the only route by which _actuallyClose becomes true, so it is
            // the only path that lets this window really close.
            Application.Current.Exit += ApplicationExiting;
        }

        /// <summary>
        /// When the application is exiting close this window.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ApplicationExiting(object sender, ExitEventArgs e)
        {
            _actuallyClose = true;
            Close();
        }

        /// <summary>
        /// When the window is closing, cancel and hide the dialog unless we an actually exiting.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (_actuallyClose)
            {
                return;
            }
            // Every close that is not part of application exit, including OK, Cancel, Escape and
            // the title-bar button, is cancelled and the window is only hidden, so the same
            // instance can be shown again.
            e.Cancel = true;
            Visibility = Visibility.Hidden;
        }

        internal void ResetValues()
        {
            // Drops any edits left over from before the window was hidden by reloading the saved
            // settings.
            Options.ResetValues();
        }

        private void CancelClicked(object sender, EventArgs e)
        {
            Close();
        }

        private void OkClicked(object sender, EventArgs e)
        {
            // Settings are saved before Close, which hides the window rather than closing it.
            Options.Save();
            Close();
        }

        private void ApplyClicked(object sender, RoutedEventArgs e)
        {
            Options.Save();
        }
    }
}
