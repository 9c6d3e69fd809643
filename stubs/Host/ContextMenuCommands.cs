// The host's right-click: CONTEXTMENU picks objects (they become the implied selection), opens the right-click menus the
// plug-ins added for the first one's class (Application.AddObjectContextMenuExtension; each menu's Popup runs), prints
// their items, and chooses the item named by its path ("Menu|Item").
using System.Collections.Generic;
using System.Linq;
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
        public static void Register() => Utils.AddCommand("HOST", "CONTEXTMENU", "CONTEXTMENU", CommandFlags.Modal, ContextMenu);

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
