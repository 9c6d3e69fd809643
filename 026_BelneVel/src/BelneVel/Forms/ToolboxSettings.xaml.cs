/*
 * Settings panel for the toolbox that writes folder and file choices into the application settings
 * and opens related files. The constructor hides the alignment, station precision, zoom and
 * tooltip controls and shows only the C3D file locations. Browse handlers store each chosen path
 * twice, in a user* and a Local* setting. File choices must pass an extension check, which on
 * failure shows a message and highlights the post block library fields. Other buttons reload
 * defaults, open XML and log files, or validate blocks against the signs XML.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelneVel.Forms
{
    public partial class ToolboxSettings : UserControl
    {
        /// <summary>
        /// Becomes true only when InitializeUI finishes without an exception; the post block and
        /// panel folder handlers return early while it is false.
        /// </summary>
        private bool isInitialized = false;

        public ToolboxSettings()
        {
            InitializeComponent();
            InitializeUI();
        }

        private void InitializeUI()
        {
            try
            {
                UserControlUtility.SetTheme(this);

                // These rows start hidden; the C3D locations group is the one shown.
                labelAlignment.Visibility = Visibility.Hidden;
                cboAlignment.Visibility = Visibility.Hidden;
                labelStationPrecision.Visibility = Visibility.Hidden;
                cboStationPrecision.Visibility = Visibility.Hidden;
                labelZoomView.Visibility = Visibility.Hidden;
                cboZoomView.Visibility = Visibility.Hidden;

                C3DFileLocations.Visibility = Visibility.Visible;
                ORDFileLocations.Visibility = Visibility.Hidden;
                borderShowToolTips.Visibility = Visibility.Hidden;

                // Label text and the log file path are written into Settings.Default each time the
                // control is built.
                Properties.Settings.Default.userBrowseLabel = "Browse Folder: ";
                Properties.Settings.Default.userCustomGuideLabel = "Custom Guide File: ";
                Properties.Settings.Default.userPostBlockLabel = "Post Block Library:";
                Properties.Settings.Default.userPanelBlockFolderLabel = "Panel Block Folder:";
                Properties.Settings.Default.userLogFile = Program.GetLogFilePath;

                isInitialized = true;
            }
            catch
            {
                // Any exception while building the UI leaves the flag false, so the gated handlers
                // do nothing.
                isInitialized = false;
            }
        }

        private string PeltelinSignsXmlDocPath
        {
            // For example, an AppExecutable of C:\App gives C:\App\Peltelin.Signs.xml; both the
            // Notepad button and block validation use this path.
            get { return ApplicationFolders.AppExecutable + "\\"  + "Peltelin.Signs.xml" ; }
        }

        private void btnBrowseFolder_Click(object sender, RoutedEventArgs e)
        {
            if (!IsInitialized) return;
            string pathDefault = Properties.Settings.Default.userBrowse;
            // A stored folder that no longer exists falls back to the user's Documents folder as
            // the dialog's start.
            if (!Directory.Exists(pathDefault))
                pathDefault = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
            string sbrowsePath = GUIUtility.BrowseLocalFolder(pathDefault);
            // A cancelled dialog yields an empty path, leaving both settings unchanged.
            if (string.IsNullOrEmpty(sbrowsePath)) return;
            Properties.Settings.Default.userBrowse = sbrowsePath;
            Properties.Settings.Default.LocalBrowse = sbrowsePath;
        }

        private void btnCustom_Click(object sender, RoutedEventArgs e)
        {
            string fileType = "Block";
            string ext = "dwg";
            // The dialog starts from the current post block library setting and filters to .dwg
            // files.
            string fileName = GUIUtility.OpenFile("Browse Guide Signs " + fileType + " Library",
                                Properties.Settings.Default.userPostBlockLib, "Project Files (*." + ext + ")|*." + ext, false);
            if (!ValidateFileName(fileName, "." + ext)) return;
            Properties.Settings.Default.LocalCustomGuide = fileName;
            Properties.Settings.Default.userCustomGuide = fileName;
            // Panel definitions are rebuilt so the new guide file takes effect.
            PeltelinSigns.appSettings.RefreshPanelDefs();
        }

        private void btnPostBlockLib_Click(object sender, RoutedEventArgs e)
        {
            if (!isInitialized) return;
            string fileType = "Block";
            string ext = "dwg";
            try
            {
                // An exception from the dialog or the settings is logged and the setting keeps its
                // old value.
                string fileName = GUIUtility.OpenFile("Browse Post " + fileType + " Library",
                                    Properties.Settings.Default.userPostBlockLib, "Project Files (*." + ext + ")|*." + ext, false);
                if (!ValidateFileName(fileName, "." + ext)) return;
                Properties.Settings.Default.userPostBlockLib = fileName ;
                Properties.Settings.Default.LocalPostBlockLib = fileName;
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void btnPanelBlockFolder_Click(object sender, RoutedEventArgs e)
        {
            if (!isInitialized) return;
            try
            {
                // The state kit blocks folder is the dialog's start, or Documents if that folder
                // is missing.
                string pathDefault = Program.GetStateKitBlocksFolder;
                if (!Directory.Exists(pathDefault))
                    pathDefault = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                string sbrowsePath = GUIUtility.BrowseLocalFolder(pathDefault);
                if (string.IsNullOrEmpty(sbrowsePath)) return;
                Properties.Settings.Default.userPanelBlockFolder = sbrowsePath;
                Properties.Settings.Default.LocalPanelBlockFolder = sbrowsePath;
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private bool ValidateFileName(string filename, string filetype)
        {
            // Null, empty and whitespace-only names are rejected before the extension test.
            if (String.IsNullOrWhiteSpace(filename))
            {
                ShowPanelPostCellPathError("File name is empty. Please try again.",labelPostBlockLib,tbPostBlockLib);
                return false;
            }

            // This is a substring test, so C:\x\lib.dwg passes and so does lib.dwg.bak, while
            // lib.dxf fails.
            if (!filename.Contains(filetype))
            {
                ShowPanelPostCellPathError(filename + " does not appear to be a cel library.",
                    labelPostBlockLib, tbPostBlockLib);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Shows the message, then marks the given label's foreground and the text box's border
        /// brush through these property paths.
        /// </summary>
        private void ShowPanelPostCellPathError(string errormessage, FrameworkElement feLabel, FrameworkElement feTextBox)
        {
            Active.InfoMessage(errormessage);
            ToolboxCommon.HighlightStep(feLabel, "Foreground.Color", false);
            ToolboxCommon.HighlightStep(feTextBox, "(Border.BorderBrush).(SolidColorBrush.Color)",false);
        }

        private void cbSorting_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            PeltelinSigns.SortAssemblies();
        }

        private void btnDefaults_Click(object sender, RoutedEventArgs e)
        {
            // Folder settings are loaded before the toolbox defaults on the same SettingsUtility
            // instance.
            SettingsUtility settings = new SettingsUtility(true);
            settings.LoadFolderSettings();
            settings.LoadDefaultToolboxSettings();
        }

        private void tbCustom_TextChanged(object sender, TextChangedEventArgs e)
        {
            PeltelinSigns.appSettings.RefreshPanelDefs();
            // Each text change rebuilds panel definitions in both the settings and the assembly
            // toolbox.
            PeltelinSigns.toolboxAssembly.RefreshPanelDefs();
        }

        private void btnPELTELINSignsXml_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Notepad is started directly with the path as its argument; a failure to start is
                // logged.
                Process.Start("notepad.exe", PeltelinSignsXmlDocPath);
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void btnSettingsDefaultXml_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // UseShellExecute lets the operating system open the settings file with the
                // program tied to its extension, since the path names a document rather than a
                // program.
                Process.Start(new ProcessStartInfo(Program.SettingsDefaultFilePath) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void btnErrorLog_Click(object sender, RoutedEventArgs e)
        {
            SettingsUtility.OpenLoggerFile(Properties.Settings.Default.userLogFile);
        }

        private void btnValidateBlocks_Click(object sender, RoutedEventArgs e)
        {
            // Blocks are checked against the same signs XML that the Notepad button opens.
            CellValidation.ValidateCellsAvailable(PeltelinSignsXmlDocPath);
        }

        private void cbTheme_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            PeltelinSigns.SetTheme();
        }
    }
}
