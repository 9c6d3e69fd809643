// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.Application (see stubs/AutoCAD): as Core.Application, plus
// the WinForms dialogs parts show (they open for real; under a script, on Xvfb).
using System.Windows.Forms;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => Core.Application.DocumentManager;

        /// <summary>AutoCAD's COM application object (see Interop.AcadApplication).</summary>
        public static object AcadApplication { get; } = new Interop.AcadApplication();
        public static event System.EventHandler Idle
        {
            add => Core.Application.Idle += value;
            remove => Core.Application.Idle -= value;
        }

        public static event System.EventHandler BeginQuit
        {
            add => Core.Application.BeginQuit += value;
            remove => Core.Application.BeginQuit -= value;
        }

        public static Windows.StatusBar StatusBar => Core.Application.StatusBar;

        public static Windows.Window MainWindow { get; } = new Windows.Window();

        public static object GetSystemVariable(string name) => Core.Application.GetSystemVariable(name);

        public static void SetSystemVariable(string name, object value) => Core.Application.SetSystemVariable(name, value);

        public static void ShowAlertDialog(string message) => Core.Application.ShowAlertDialog(message);

        public static DialogResult ShowModalDialog(Form formToShow) => formToShow.ShowDialog();

        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow, bool persist) => formToShow.ShowDialog(owner);

        public static void ShowModelessDialog(Form formToShow) => formToShow.Show();

        public static void ShowModelessDialog(IWin32Window owner, Form formToShow, bool persist) => formToShow.Show(owner);
    
        public static event SystemVariableChangedEventHandler SystemVariableChanged
        {
            add => Core.Application.SystemVariableChanged += value;
            remove => Core.Application.SystemVariableChanged -= value;
        }

        /// <summary>WPF windows can't open under Mono: showing one is where a part's run stops.</summary>
        public static void ShowModelessWindow(System.Windows.Window window) => Core.Application.ShowModelessWindow(window);

        /// <summary>The right-click menus added for objects of a class (the host's CONTEXTMENU opens them).</summary>
        internal static readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<Runtime.RXClass, Windows.ContextMenuExtension>> ObjectContextMenus =
            new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<Runtime.RXClass, Windows.ContextMenuExtension>>();

        public static void AddObjectContextMenuExtension(Runtime.RXClass runtimeClass, Windows.ContextMenuExtension e) =>
            ObjectContextMenus.Add(new System.Collections.Generic.KeyValuePair<Runtime.RXClass, Windows.ContextMenuExtension>(runtimeClass, e));
    }
}
