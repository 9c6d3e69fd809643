/*
 * Provides UI helpers for an AutoCAD add-in. They pick a dark or light resource dictionary from
 * the COLORTHEME system variable and apply it to FormLoader.pbgForm or to a given
 * PlaceBlockGroupForm. They also pick XML file paths through standard open and save dialogs and
 * open the log file with its associated program. SysVarChanged re-applies the theme when
 * COLORTHEME changes. The dialog helpers report their outcome through the nested Status enum and
 * return the path through an out parameter.
 */
using System;
using System.IO;
using System.Diagnostics;
using AcAp = Autodesk.AutoCAD.ApplicationServices;
using System.Windows;
using System.Windows.Media;
using PlaceBlockGroupCore.Forms;

namespace PlaceBlockGroupCore
{
    public static class UIUtility
    {
        public static string theme
        {
            get
            {
                // COLORTHEME 0 maps to the dark dictionary. Any other integer, not only 1, maps to
                // light, and a value that is not an integer makes int.Parse throw.
                var sysvarColorTheme = AcAp.Core.Application.GetSystemVariable("COLORTHEME");
                int currentThemeColor = int.Parse(sysvarColorTheme.ToString());
                if (currentThemeColor == 0)
                    return "ThemeDark.xaml";
                else  // == 1
                    return "ThemeLight.xaml";
            }
        }

        /// <summary>
        /// Has the signature of the host's system-variable-changed event and acts only on a
        /// completed COLORTHEME change. Errors are logged, not allowed to escape into the event.
        /// </summary>
        public static void SysVarChanged(object sender, AcAp.SystemVariableChangedEventArgs e)
        {
            try
            {
                if (e.Name == "COLORTHEME" && e.Changed == true)
                    SetTheme();
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("PBG FormUtility - SysVarChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        public static void SetTheme()
        {
            try
            {
                if (FormLoader.pbgForm != null)
                {
                    // Clearing before adding keeps exactly one theme dictionary, so repeated theme
                    // switches do not stack. It also removes any other merged dictionaries on the
                    // form.
                    FormLoader.pbgForm.Resources.MergedDictionaries.Clear();
                    // The pack URI resolves ThemeDark.xaml or ThemeLight.xaml inside the Forms
                    // folder of the PlaceBlockGroupCore assembly.
                    FormLoader.pbgForm.Resources.MergedDictionaries.Add(new ResourceDictionary()
                    {
                        Source = new Uri(@"pack://application:,,,/PlaceBlockGroupCore;component/Forms/" + UIUtility.theme)
                    });
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("PBG FormUtility - SetTheme: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Unlike SetTheme, this works on the form it is given and does not catch exceptions. It
        /// also colours six labels directly: white on the dark theme and black on the light one.
        /// </summary>
        public static void SetControlThemes(PlaceBlockGroupForm uc)
        {
            if (uc == null)
                return;

            uc.Resources.MergedDictionaries.Clear();
            uc.Resources.MergedDictionaries.Add(new ResourceDictionary()
            {
                Source = new Uri(@"pack://application:,,,/PlaceBlockGroupCore;component/Forms/" + UIUtility.theme)
            });

            // Each comparison reads UIUtility.theme again, which queries COLORTHEME again.
            uc.labelCenter.Foreground = new SolidColorBrush(UIUtility.theme == "ThemeDark.xaml" ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);
            uc.labelCenterCustom.Foreground = new SolidColorBrush(UIUtility.theme == "ThemeDark.xaml" ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);

            uc.labelUpstream.Foreground = new SolidColorBrush(UIUtility.theme == "ThemeDark.xaml" ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);
            uc.labelUpstreamCustom.Foreground = new SolidColorBrush(UIUtility.theme == "ThemeDark.xaml" ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);

            uc.labelDownstream.Foreground = new SolidColorBrush(UIUtility.theme == "ThemeDark.xaml" ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);
            uc.labelDownstreamCustom.Foreground = new SolidColorBrush(UIUtility.theme == "ThemeDark.xaml" ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);
        }

        /// <summary>
        /// Returns Canceled when the dialog is dismissed, Failed when OK comes back with a blank
        /// name, and Success otherwise. path stays empty unless OK was pressed.
        /// </summary>
        public static Status BrowseForXmlPath(string title, out string path)
        {
            path = string.Empty;
            
            var browser = new System.Windows.Forms.OpenFileDialog();
            browser.Filter = "Xml file (*.xml)|*.xml";
            browser.Multiselect = false;
            browser.Title = title;

            var result = browser.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                path = browser.FileName;
                if (string.IsNullOrWhiteSpace(path))
                {
                    return Status.Failed;
                }
                
                return Status.Success;
            }

            return Status.Canceled;
        }

        /// <summary>
        /// Uses the same outcome mapping as BrowseForXmlPath but with a save dialog, so the
        /// returned path may name a file that does not exist yet.
        /// </summary>
        public static Status SaveXmlFilePath(string title, out string path)
        {
            path = string.Empty;

            var saveFileDialog = new System.Windows.Forms.SaveFileDialog();
            saveFileDialog.Filter = "Xml file (*.xml)|*.xml";
            saveFileDialog.Title = title;

            var result = saveFileDialog.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                path = saveFileDialog.FileName;
                if (string.IsNullOrWhiteSpace(path))
                {
                    return Status.Failed;
                }

                return Status.Success;
            }

            return Status.Canceled;
        }

        /// <summary>
        /// A missing file produces an information message instead of an error. Otherwise the path
        /// goes to the shell with UseShellExecute, so the program associated with its extension
        /// opens it.
        /// </summary>
        public static void OpenLoggerFile(string LogFilePath)
        {
            try
            {
                if (!File.Exists(LogFilePath))
                {
                    Active.InfoMessage("The log file does not exist yet:" + Environment.NewLine + LogFilePath);
                    return;
                }

                var psi = new ProcessStartInfo
                {
                    FileName = LogFilePath,
                    UseShellExecute = true
                };

                Process.Start(psi);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
                Active.InfoMessage("Unable to open the log file:" + Environment.NewLine + LogFilePath);
            }
        }

        /// <summary>
        /// Nested in UIUtility, so callers refer to it as UIUtility.Status.
        /// </summary>
        public enum Status
        {
            Canceled = -1,
            Failed = 0,
            Success = 1
        }
    }
}
