/*
 * Holds the settings for exporting a chart surface and performs the export. The constructor
 * captures the surface's current pixel size and builds a default path from the user's Pictures
 * folder, the chart title and an .xps extension. These settings can be edited before Save is
 * called. Save either writes a file, with the format chosen from the path's extension, or puts a
 * bitmap on the clipboard. It then closes the host window.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Input;
using SciChart.Charting.Visuals;
using SciChart.Core;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Saving
{
    internal class SaveChartModel
    {
        private SciChartSurface Surface { get; set; }
        public SaveMethod Method { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public string FileLocation { get; set; }
        private Window Container { get; set; }

        public SaveChartModel(Chart2D chart, Window container)
        {
            Surface = chart.Surface;
            // ActualWidth and ActualHeight are truncated to whole pixels, so a surface that has
            // not been laid out yet gives 0.
            Width = (int)Surface.ActualWidth;
            Height = (int)Surface.ActualHeight;
            Method = SaveMethod.File;
            Container = container;
            FileLocation = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures) + "\\" +
                           chart.ViewModel.ChartTitle + ".xps";
            Console.WriteLine("Using " + FileLocation + " as default path.");
        }

        internal void Save()
        {
            // The finally block resets the wait cursor even if an exception escapes. Export errors
            // are only written to the console.
            Mouse.OverrideCursor = Cursors.Wait;
            try
            {
                try
                {
                    switch (Method)
                    {
                        case SaveMethod.File:
                            SaveToFile();
                            break;
                        case SaveMethod.Clipboard:
                            SaveToClipboard();
                            break;
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine("Unable to save the plot " + Method);
                    Console.WriteLine(e.Message);
                    Console.WriteLine(e.StackTrace);
                }
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }

            // This runs after a successful export and after a caught failure, so the dialog closes
            // either way.
            Container.Close();
        }

        private void SaveToFile()
        {
            var type = GetExportType();
            Surface.ExportToFile(FileLocation, type, true, new Size(Width, Height));
            if (File.Exists(FileLocation))
            {
                // Opens Explorer with the written file selected. Quotes are stripped from the path
                // so they cannot break the quoted argument.
                Process.Start("explorer.exe", "/select, \"" + FileLocation.Replace("\"", string.Empty) + "\"");
            }
        }

        private ExportType GetExportType()
        {
            // The extension is compared case-insensitively, so 'plot.PNG' exports as Png.
            // 'plot.tif', 'plot.jpeg' or a path with no extension falls to the else branch, which
            // renames FileLocation to 'plot.bmp' and exports as Bitmap.
            var extension = Path.GetExtension(FileLocation).TrimStart('.').ToLower();
            var type = ExportType.Bitmap;
            if (extension.Equals("xps"))
            {
                type = ExportType.Xps;
            }
            else if (extension.Equals("png"))
            {
                type = ExportType.Png;
            }
            else if (extension.Equals("jpg"))
            {
                type = ExportType.Jpeg;
            }
            else
            {
                FileLocation = Path.ChangeExtension(FileLocation, "bmp");
            }

            return type;
        }

        private void SaveToClipboard()
        {
            var bitmap = Surface.ExportToBitmapSource(true, new Size(Width, Height));
            Clipboard.SetImage(bitmap);
        }

        internal void CancelSave()
        {
            Container.Close();
        }
    }
}
