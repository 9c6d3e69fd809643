// The host's commands that act on the open windows (palettes, dialogs) as a user would, so that a script can drive them:
//   UICLICK  <control or menu item name>             clicks it (a button, tool strip item or menu item)
//   UISELECT <control name> <text[|text...]>        selects: a combo box item, the grid rows with a cell of that text,
//                                                     or the tree node of that path (Parent\Child)
// Names are the controls' own (their designer field names), looked up in every open form and its controls.
// A message box that a part shows is printed on the command line ("[caption] text") and closed, so a script never waits.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Autodesk.AutoCAD.EditorInput;
using StandIn;

namespace Host
{
    public static class WindowCommands
    {
        private static Editor Editor => Application.DocumentManager.MdiActiveDocument.Editor;

        private static readonly Timer MessageBoxCloser = new Timer { Interval = 50 };

        public static void Register()
        {
            MessageBoxCloser.Tick += (sender, e) => CloseMessageBoxes();
            MessageBoxCloser.Start();
            Autodesk.AutoCAD.Internal.Utils.AddCommand("HOST", "UICLICK", "UICLICK", 0, Click);
            Autodesk.AutoCAD.Internal.Utils.AddCommand("HOST", "UISELECT", "UISELECT", 0, Select);
            CommandLine.WindowActions.UnionWith(new[] { "UICLICK", "UISELECT" });
        }

        private static void Click()
        {
            object target = Ask("Control to click:");
            if (target is ToolStripItem item) item.PerformClick();
            else if (target is Button button) button.PerformClick();
            else if (target != null) CommandLine.Write("\n" + target.GetType().Name + " can't be clicked.");
        }

        private static void Select()
        {
            object target = Ask("Control to select in:");
            if (target == null) return;
            PromptResult answer = Editor.GetString(new PromptStringOptions("Item:") { AllowSpaces = true });
            if (answer.Status != PromptStatus.OK) return;
            string[] texts = answer.StringResult.Split('|');
            switch (target)
            {
                case ToolStripComboBox combo: combo.SelectedIndex = combo.FindStringExact(texts[0]); break;
                case ComboBox combo: combo.SelectedIndex = combo.FindStringExact(texts[0]); break;
                case TreeView tree: tree.SelectedNode = Nodes(tree.Nodes).FirstOrDefault(n => n.FullPath == texts[0]); break;
                case DataGridView grid:
                    grid.ClearSelection();
                    foreach (DataGridViewRow row in grid.Rows)
                        if (row.Cells.Cast<DataGridViewCell>().Any(c => texts.Contains(Convert.ToString(c.FormattedValue)))) row.Selected = true;
                    CommandLine.Write("\n" + grid.SelectedRows.Count + " row(s) selected.");
                    break;
                default: CommandLine.Write("\n" + target.GetType().Name + " can't select items."); break;
            }
        }

        private static void CloseMessageBoxes()
        {
            foreach (Form box in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
            {
                object text = box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(box);
                CommandLine.Write("\n[" + box.Text + "] " + text);
                box.Close();
            }
        }

        /// <summary>Asks for a control's name and finds it (a field of that name in an open form or any control in it).</summary>
        private static object Ask(string message)
        {
            PromptResult answer = Editor.GetString(new PromptStringOptions(message) { AllowSpaces = true });
            if (answer.Status != PromptStatus.OK) return null;
            foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToList())
                foreach (Control control in Controls(form))
                {
                    FieldInfo field = control.GetType().GetField(answer.StringResult, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
                    if (field != null && field.GetValue(control) != null) return field.GetValue(control);
                }
            CommandLine.Write("\nNo open window has a control named " + answer.StringResult + ".");
            return null;
        }

        private static IEnumerable<Control> Controls(Control parent) =>
            new[] { parent }.Concat(parent.Controls.Cast<Control>().SelectMany(Controls));

        private static IEnumerable<TreeNode> Nodes(TreeNodeCollection nodes) =>
            nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(Nodes(n.Nodes)));
    }
}
