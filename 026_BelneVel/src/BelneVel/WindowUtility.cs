/*
 * Sets a WPF window's title, border, state and resize mode, then loads the dark or light theme
 * chosen from COLORTHEME, in the same way as UserControlUtility.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using System.Windows;

namespace BelneVel;

public static class WindowUtility
{
    #region methods - internal

    public static void SetWindowProperties(System.Windows.Window window, string title = "", ResizeMode resizeMode = ResizeMode.NoResize)
    {
        try
        {
            // An empty or null title keeps the window's current title.
            if (!string.IsNullOrEmpty(title))
                window.Title = title;
            window.WindowStyle = WindowStyle.SingleBorderWindow;
            window.WindowState = WindowState.Normal;
            window.ResizeMode = resizeMode;

            string assemblyName = "BelneVel";
            // If the theme lookup throws, the window properties above are already applied and only
            // the theme is skipped.
            string theme = int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0 ? "ThemeDark.xaml" : "ThemeLight.xaml";
            window.Resources.MergedDictionaries.Clear();
            window.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary
            {
                Source = new Uri($"pack://application:,,,/{assemblyName};component/Forms/{theme}", UriKind.Absolute)
            });
        }
        catch (Exception err)
        {
            LoggerUtility.LogEx(err);
        }
    }

    #endregion
}
