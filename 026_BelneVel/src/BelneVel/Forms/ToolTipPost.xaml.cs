using System;
using System.Windows.Controls;
using Autodesk.AutoCAD.ApplicationServices.Core;

namespace BelneVel.Forms
{
    /// <summary>
    /// Interaction logic for ToolTipPost.xaml
    /// </summary>
    public partial class ToolTipPost : UserControl
    {
        public ToolTipPost()
        {
            try
            {
                InitializeComponent();

                string sTheme = String.Empty;
                // The COLORTHEME value is read once at construction, so a theme change in AutoCAD
                // does not reach an already built tooltip.
                if (int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0)
                    sTheme = "ThemeDark.xaml";
                else
                    sTheme = "ThemeLight.xaml";

                // The pack URI must match the assembly name BelneVel and the Forms folder, or
                // loading throws and the tooltip keeps default styles.
                Resources.MergedDictionaries.Clear();
                Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary() { Source = new System.Uri("pack://application:,,,/BelneVel;component/Forms/" + sTheme, System.UriKind.Absolute) });
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolTipPost - ToolTipPost: " + ex.Message);
            }
        }
    }
}
