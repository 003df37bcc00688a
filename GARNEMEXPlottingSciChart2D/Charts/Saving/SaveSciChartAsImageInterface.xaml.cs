/*
 * Code-behind for the save-chart dialog. It wraps the given SaveChartModel in a SaveChartViewModel
 * that becomes the data context, and it fills the method combo box with every SaveMethod value.
 * Save and Cancel clicks are forwarded to that view model. A file path is picked through an
 * open-file dialog, and the chosen name is written back to the view model. Choosing Clipboard
 * disables the file-location controls.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Saving
{
    internal partial class SaveSciChartAsImageInterface : UserControl
    {
        public SaveChartViewModel View { get; set; }

        public SaveSciChartAsImageInterface(SaveChartModel model)
        {
            InitializeComponent();
            View = new SaveChartViewModel(model);
            DataContext = View;
            CmbMethodCombo.ItemsSource = Enum.GetValues(typeof(SaveMethod));
        }

        private void FileLocationClicked_Event(object sender, RoutedEventArgs e)
        {
            // CheckFileExists is false so that a new file name can be typed. The dialog starts at
            // the current location.
            var dlg = new OpenFileDialog
            {
                AddExtension = true,
                CheckFileExists = false,
                CheckPathExists = true,
                DefaultExt = "Vector Graphic (*.xps)| .xps",
                FileName = View.FileLocation,
                Title = "Save screenshot to ...",
                Filter =
                    "Vector Graphic (*.xps)|*.xps|Portable Network Graphics (*.png)|*.png|Bitmap (*.bmp)|*.bmp|JPEG (*.jpg)|*.jpg",
                Multiselect = false
            };

            // The ShowDialog result is not checked, so whatever FileName holds afterwards is
            // written back.
            dlg.ShowDialog(Window.GetWindow(this));
            View.FileLocation = dlg.FileName;
        }

        private void SaveClicked_Event(object sender, RoutedEventArgs e)
        {
            View.Save();
        }

        private void CancelClicked_Event(object sender, RoutedEventArgs e)
        {
            View.CancelSave();
        }

        private void CmbMethodCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The type check skips a null selection or a selection that is not a SaveMethod.
            if (CmbMethodCombo.SelectedItem is SaveMethod)
            {
                var method = (SaveMethod)CmbMethodCombo.SelectedItem;
                switch (method)
                {
                    case SaveMethod.File:
                        LblFileLoc.IsEnabled = true;
                        GrdFileLoc.IsEnabled = true;
                        break;
                    case SaveMethod.Clipboard:
                        LblFileLoc.IsEnabled = false;
                        GrdFileLoc.IsEnabled = false;
                        break;
                    default:
                        Console.WriteLine("Currently unsupported Save Method: " + method);
                        break;
                }
            }
        }
    }
}
