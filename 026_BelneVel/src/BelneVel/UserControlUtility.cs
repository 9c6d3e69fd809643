/*
 * Loads the theme resource dictionary that matches AutoCAD's COLORTHEME setting into a WPF Window
 * or UserControl; both overloads do the same work.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;

namespace BelneVel;

public static class UserControlUtility
{
    #region methods - internal

    public static void SetTheme(System.Windows.Window window)
    {
        try
        {
            string assemblyName = "BelneVel";
            // COLORTHEME 0 picks the dark theme and any other number picks the light one. A value
            // that does not parse throws before Clear, so the existing resources stay and the
            // error is logged.
            string theme = int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0 ? "ThemeDark.xaml" : "ThemeLight.xaml";
            // Clear removes every merged dictionary on the element, not only an earlier theme, so
            // the chosen theme becomes the only merged dictionary.
            window.Resources.MergedDictionaries.Clear();
            window.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary
            {
                Source = new Uri($"pack://application:,,,/{assemblyName};component/Forms/{theme}", UriKind.Absolute),
            });
        }
        catch (Exception err)
        {
            LoggerUtility.LogEx(err);
        }
    }

    public static void SetTheme(System.Windows.Controls.UserControl userControl)
    {
        try
        {
            string assemblyName = "BelneVel";
            string theme = int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0 ? "ThemeDark.xaml" : "ThemeLight.xaml";
            userControl.Resources.MergedDictionaries.Clear();
            userControl.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary
            {
                Source = new Uri($"pack://application:,,,/{assemblyName};component/Forms/{theme}", UriKind.Absolute),      
            });
        }
        catch (Exception err)
        {
            LoggerUtility.LogEx(err);
        }

    }

    #endregion
}
