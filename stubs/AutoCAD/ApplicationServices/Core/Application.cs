// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.Core.Application (see stubs/AutoCAD): the documents and the
// system variables (a drawing's own header variables first, then the session's).
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        private static readonly Dictionary<string, object> sessionVariables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            ["CMDECHO"] = (short)1,
            ["FILEDIA"] = (short)1,
            ["CANNOSCALE"] = "1:1",
            ["ANNOAUTOSCALE"] = (short)-4,
            ["ANNOALLVISIBLE"] = (short)0,
            ["COLORTHEME"] = (short)1,
            ["AUTOSNAP"] = (short)63,
            ["OSMODE"] = (short)4133
        };

        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();

        /// <summary>Raised when the command line waits for the next command (after each command of a script).</summary>
        public static event EventHandler Idle;

        /// <summary>Raised when the session ends.</summary>
        public static event EventHandler BeginQuit;

        internal static void OnIdle() => Idle?.Invoke(null, EventArgs.Empty);

        internal static void OnBeginQuit() => BeginQuit?.Invoke(null, EventArgs.Empty);

        /// <summary>The status bar of the application window: its tray items.</summary>
        public static Windows.StatusBar StatusBar { get; } = new Windows.StatusBar();

        public static event SystemVariableChangedEventHandler SystemVariableChanged;

        /// <summary>Shows a WPF window modally (Mono has no WPF: only on Windows).</summary>
        public static bool? ShowModalWindow(System.Windows.Window formToShow) => formToShow.ShowDialog();

        /// <summary>WPF windows can't open under Mono: showing one is where a part's run stops.</summary>
        public static void ShowModelessWindow(System.Windows.Window formToShow) => formToShow.Show();

        public static void ShowModelessWindow(System.Windows.Window owner, System.Windows.Window formToShow, bool persistSizeAndPosition) => formToShow.Show();

        public static object GetSystemVariable(string name)
        {
            // DWGTITLED: 1 once the active drawing has a file of its own
            if (string.Equals(name, "DWGTITLED", StringComparison.OrdinalIgnoreCase) && DocumentManager.MdiActiveDocument != null)
                return (short)(System.IO.Path.IsPathRooted(DocumentManager.MdiActiveDocument.Name) ? 1 : 0);
            Dictionary<string, object> variables = Owner(name);
            if (variables == null) throw new Runtime.Exception(ErrorStatus.InvalidInput, "unknown system variable " + name);
            return variables[name];
        }

        public static void SetSystemVariable(string name, object value)
        {
            Dictionary<string, object> variables = Owner(name);
            if (variables == null) throw new Runtime.Exception(ErrorStatus.InvalidInput, "unknown system variable " + name);
            object old = variables[name];
            variables[name] = Convert.ChangeType(value, old.GetType(), System.Globalization.CultureInfo.InvariantCulture);
            SystemVariableChanged?.Invoke(null, new SystemVariableChangedEventArgs(name, !Equals(old, variables[name])));
        }

        private static Dictionary<string, object> Owner(string name)
        {
            Dictionary<string, object> drawing = DocumentManager.MdiActiveDocument?.Database.Variables;
            if (drawing != null && drawing.ContainsKey(name)) return drawing;
            return sessionVariables.ContainsKey(name) ? sessionVariables : null;
        }

        /// <summary>The stand-in has no screen to refresh.</summary>
        public static void UpdateScreen() { }

        /// <summary>AutoCAD's alert box; the stand-in prints it on the command line so that a script never waits on it.</summary>
        public static void ShowAlertDialog(string message) => StandIn.CommandLine.Write("\n[Alert] " + message);
    }
}
