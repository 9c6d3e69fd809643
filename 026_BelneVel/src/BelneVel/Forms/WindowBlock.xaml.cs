/*
 * Window that shows an xref name and a block name and can be placed relative to a screen point.
 * Its theme dictionary is chosen from AutoCAD's COLORTHEME as in the tooltip panels, with failures
 * logged.
 */
using System;
using System.Windows;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BelneVel.Forms
{
    public partial class WindowBlock : Window
    {
        public WindowBlock()
        {
            try
            {
                InitializeComponent();

                string sTheme = String.Empty;
                if (int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0)
                    sTheme = "ThemeDark.xaml";
                else
                    sTheme = "ThemeLight.xaml";

                Resources.MergedDictionaries.Clear();
                Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary() { Source = new System.Uri("pack://application:,,,/BelneVel;component/Forms/" + sTheme, System.UriKind.Absolute) });
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("WindowBlock - WindowBlock: " + ex.Message);
            }
        }

        /// <summary>
        /// Fills the two content labels; either name may be any string.
        /// </summary>
        public void SetText(string xrefName, string blockName)
        {
            XrefName.Content = xrefName;
            BlockName.Content = blockName;
        }

        /// <summary>
        /// Offsets the window from the given point: x 100, y 200 puts its top-left corner at Left
        /// 120, Top 250, keeping the corner off the point.
        /// </summary>
        public void Move(double x, double y)
        {
            Left = x + 20;
            Top = y + 50;
        }
    }
}
