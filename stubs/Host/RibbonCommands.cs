// The host's ribbon (AutoCAD's ribbon on screen): RIBBON prints each tab, panel and item with its command, and RIBBONCLICK
// presses the button whose text it is given, handing the button to its CommandHandler as a click does.
using System.Linq;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using StandIn;

namespace Host
{
    public static class RibbonCommands
    {
        public static void Register()
        {
            Utils.AddCommand("HOST", "RIBBON", "RIBBON", CommandFlags.Modal, Show);
            Utils.AddCommand("HOST", "RIBBONCLICK", "RIBBONCLICK", CommandFlags.Modal, Click);
        }

        private static RibbonControl Ribbon => RibbonServices.RibbonPaletteSet.RibbonControl;

        private static void Show()
        {
            if (Ribbon.Tabs.Count == 0) CommandLine.Write("\nThe ribbon has no tabs.");
            foreach (RibbonTab tab in Ribbon.Tabs)
            {
                CommandLine.Write("\nTab \"" + tab.Title + "\" Id=" + tab.Id);
                foreach (RibbonPanel panel in tab.Panels)
                {
                    CommandLine.Write("\n  Panel \"" + panel.Source?.Title + "\"");
                    if (panel.Source != null) Show(panel.Source.Items, 2);
                }
            }
        }

        private static void Show(IEnumerable<RibbonItem> items, int depth)
        {
            string indent = new string(' ', 2 * depth);
            foreach (RibbonItem item in items)
            {
                switch (item)
                {
                    case RibbonFlowPanel flow:
                        CommandLine.Write("\n" + indent + "FlowPanel");
                        Show(flow.Items, depth + 1);
                        break;
                    case RibbonPanelBreak _:
                        CommandLine.Write("\n" + indent + "PanelBreak (slide-out below)");
                        break;
                    case RibbonButton button:
                        var tip = button.ToolTip as RibbonToolTip;
                        CommandLine.Write("\n" + indent + "Button \"" + button.Text + "\" Size=" + button.Size + " Orientation=" + button.Orientation +
                                          " ShowText=" + button.ShowText + " Command=\"" + button.CommandParameter + "\"" +
                                          (button.HelpSource == null ? "" : " Help=" + button.HelpSource) +
                                          (tip == null ? "" : " ToolTip=\"" + tip.Title + ": " + tip.Content + "\""));
                        break;
                    default:
                        CommandLine.Write("\n" + indent + item.GetType().Name + " \"" + item.Text + "\"");
                        break;
                }
            }
        }

        private static IEnumerable<RibbonItem> Items(IEnumerable<RibbonItem> items) =>
            items.SelectMany(i => i is RibbonFlowPanel flow ? Items(flow.Items) : new[] { i });

        private static void Click()
        {
            Editor editor = Application.DocumentManager.MdiActiveDocument.Editor;
            PromptResult text = editor.GetString(new PromptStringOptions("Button text:") { AllowSpaces = true });
            if (text.Status != PromptStatus.OK) return;
            RibbonButton button = Ribbon.Tabs.SelectMany(t => t.Panels).Where(p => p.Source != null).SelectMany(p => Items(p.Source.Items))
                .OfType<RibbonButton>().FirstOrDefault(b => string.Equals(b.Text, text.StringResult, System.StringComparison.OrdinalIgnoreCase));
            if (button == null)
            {
                CommandLine.Write("\nNo ribbon button \"" + text.StringResult + "\".");
                return;
            }
            if (button.CommandHandler != null && button.CommandHandler.CanExecute(button)) button.CommandHandler.Execute(button);
        }
    }
}
