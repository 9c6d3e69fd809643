/*
 * Builds a tooltip panel whose styles follow the AutoCAD color theme: a COLORTHEME value of 0
 * loads the dark resource dictionary, and any other value loads the light one. A failure in layout
 * loading, theme parsing or dictionary loading is logged rather than thrown.
 */
using System;
using System.Windows.Controls;
using Autodesk.AutoCAD.ApplicationServices.Core;

namespace BelneVel.Forms
{
    public partial class ToolTipPanel : UserControl
    {
        public ToolTipPanel()
        {
            try
            {
                InitializeComponent();
                string sTheme = String.Empty;
                if (int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0)
                    sTheme = "ThemeDark.xaml";
                else
                    sTheme = "ThemeLight.xaml";

                // Clearing first leaves exactly one theme dictionary merged.
                Resources.MergedDictionaries.Clear();
                Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary() { Source = new System.Uri("pack://application:,,,/BelneVel;component/Forms/" + sTheme, System.UriKind.Absolute) });
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolTipPanel - ToolTipPanel: " + ex.Message);
            }
        }
    }
}
