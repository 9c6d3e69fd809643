// The host's right-click: CONTEXTMENU picks objects (they become the implied selection), opens the right-click menus the
// plug-ins added for the first one's class (Application.AddObjectContextMenuExtension; each menu's Popup runs), prints
// their items, and chooses the item named by its path ("Menu|Item"). TRAYCLICK presses a tray item (named by its tooltip)
// with the right button; a WinForms menu that its handler shows on the main window is printed the same way and its item
// named on the next line chosen.
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using Control = System.Windows.Forms.Control;
using Menu = System.Windows.Forms.Menu;
using MouseButtons = System.Windows.Forms.MouseButtons;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using StandIn;

namespace Host
{
    public static class ContextMenuCommands
    {
        public static void Register()
        {
            Utils.AddCommand("HOST", "CONTEXTMENU", "CONTEXTMENU", CommandFlags.Modal, ContextMenu);
            Utils.AddCommand("HOST", "TRAYCLICK", "TRAYCLICK", CommandFlags.Modal, TrayClick);
        }

        private static void ContextMenu()
        {
            Editor editor = Application.DocumentManager.MdiActiveDocument.Editor;
            PromptSelectionResult picked = editor.GetSelection();
            if (picked.Status != PromptStatus.OK) return;
            ObjectId[] ids = picked.Value.GetObjectIds();
            editor.SetImpliedSelection(ids);
            RXClass kind = ids[0].ObjectClass;
            var items = new Dictionary<string, MenuItem>();
            foreach (KeyValuePair<RXClass, ContextMenuExtension> menu in Application.ObjectContextMenus.Where(m => kind.IsDerivedFrom(m.Key)))
            {
                menu.Value.OnPopup();
                foreach (MenuItem item in menu.Value.MenuItems) Show(item, "", items);
            }
            PromptResult choice = editor.GetString(new PromptStringOptions("\nItem: ") { AllowSpaces = true });
            if (choice.Status == PromptStatus.OK && items.TryGetValue(choice.StringResult, out MenuItem chosen)) chosen.OnClick();
            else if (choice.Status == PromptStatus.OK) CommandLine.Write("\nNo item " + choice.StringResult + ".");
        }

        private static void TrayClick()
        {
            Editor editor = Application.DocumentManager.MdiActiveDocument.Editor;
            PromptResult name = editor.GetString(new PromptStringOptions("\nTray item: ") { AllowSpaces = true });
            if (name.Status != PromptStatus.OK) return;
            TrayItem tray = Application.StatusBar.TrayItems.FirstOrDefault(t => t.Visible && t.ToolTipText == name.StringResult);
            if (tray == null)
            {
                CommandLine.Write("\nNo tray item " + name.StringResult + ".");
                return;
            }
            // a WinForms menu runs its own message loop while it is open (no timer ticks there): a worker posts the
            // answer to the main window until the press has returned
            Control main = Control.FromHandle(Application.MainWindow.Handle);
            bool pressed = false;
            new Thread(() =>
            {
                while (!Volatile.Read(ref pressed))
                {
                    Thread.Sleep(50);
                    main.BeginInvoke((System.Action)(() => { if (!pressed) AnswerMenu(main, editor); }));
                }
            }) { IsBackground = true }.Start();
            tray.OnMouseDown(new StatusBarMouseDownEventArgs(MouseButtons.Right, 0, 0));
            Volatile.Write(ref pressed, true);
        }

        /// <summary>The menu open on the window (WinForms' internal menu tracker): prints its items, closes it, clicks the chosen one.</summary>
        private static void AnswerMenu(Control window, Editor editor)
        {
            const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            object tracker = typeof(Control).GetProperty("ActiveTracker", Any).GetValue(window);
            if (tracker == null) return;
            var menu = (Menu)tracker.GetType().GetField("TopMenu", Any).GetValue(tracker);
            var items = menu.MenuItems.Cast<System.Windows.Forms.MenuItem>().Where(i => i.Visible).ToList();
            foreach (System.Windows.Forms.MenuItem item in items) CommandLine.Write("\n  " + item.Text + (item.Enabled ? "" : " (disabled)"));
            PromptResult choice = editor.GetString(new PromptStringOptions("\nItem: ") { AllowSpaces = true });
            tracker.GetType().GetMethod("Deactivate", Any).Invoke(tracker, null);
            System.Windows.Forms.MenuItem chosen = items.FirstOrDefault(i => choice.Status == PromptStatus.OK && i.Text == choice.StringResult);
            if (chosen != null) chosen.PerformClick();
            else if (choice.Status == PromptStatus.OK) CommandLine.Write("\nNo item " + choice.StringResult + ".");
        }

        private static void Show(MenuItem item, string parent, Dictionary<string, MenuItem> items)
        {
            if (!item.Visible) return;
            string path = parent + item.Text;
            items[path] = item;
            CommandLine.Write("\n  " + path + (item.Enabled ? "" : " (disabled)"));
            foreach (MenuItem child in item.MenuItems) Show(child, path + "|", items);
        }
    }
}
