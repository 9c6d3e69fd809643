/*
 * WPF toolbox panel for AutoCAD that fills two layer pickers and turns button clicks into named
 * drawing commands. SetLayers runs once from the constructor and can be called again to rebuild
 * both lists from PeltelinSigns.LayersToList, preselecting the layers saved in user settings. Most
 * command buttons share one pattern: clear the placement guide's pending command, move focus to
 * the drawing view, then run the command by name. Handlers wrapped in try/catch log the exception
 * with LoggerUtility instead of letting it reach WPF.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using Autodesk.AutoCAD.EditorInput;
using System.Windows.Input;
using System.Windows;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using BelneVel.Properties;

namespace BelneVel.Forms
{
    /// <summary>
    /// Interaction logic for ToolboxOther.xaml
    /// </summary>
    public partial class ToolboxOther : UserControl
    {
        public ToolboxOther()
        {
            try
            {
                // Theme and layer lists are applied only after the XAML parts exist; a failure is
                // logged, so construction still completes.
                InitializeComponent();
                UserControlUtility.SetTheme(this);
                SetLayers();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        public void SetLayers()
        {
            try
            {
                string userConnectorLayer = Settings.Default.userConnectorLayer;
                string userLabelJigLayer = Settings.Default.userLabelJigLayer;
                // Clearing first lets SetLayers be called again without adding duplicate entries.
                cbConnectorLayer.Items.Clear();
                cbJigLayer.Items.Clear();

                List<string> toLayer = new List<string>();
                toLayer.AddRange(PeltelinSigns.LayersToList());
                // Both combo boxes get the same list, in the order set by NaturalStringComparer.
                toLayer = toLayer.OrderBy(x => x, new Common.Forms.NaturalStringComparer()).ToList();
                foreach (string layer in toLayer)
                {
                    cbConnectorLayer.Items.Add(layer);
                    cbJigLayer.Items.Add(layer);
                }
                // The saved connector layer is selected only if it is still in the list; otherwise
                // the text is not set here.
                if (cbConnectorLayer.Items.Contains(userConnectorLayer)) cbConnectorLayer.Text = userConnectorLayer;
                // The jig layer falls back to layer "0" when the saved name is not in the list.
                if (cbJigLayer.Items.Contains(userLabelJigLayer)) cbJigLayer.Text = userLabelJigLayer; else cbJigLayer.Text = "0";
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void btnConnect_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The pending placement command is cleared and the drawing view takes focus before
                // the new command is started.
                PlacementGuide.ClearCommand();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                Active.RunCommand("FDOTCONNECTPANELPOST");
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void btnGroupLabels_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                PlacementGuide.ClearCommand();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                Active.RunCommand("FDOTGROUPLABEL");
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void btnUpdateAlignment_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Text that does not parse as a number is reset to "0.0" before the alignment
                // command runs.
                double angle = 0; if (!double.TryParse(tbAngle.Text, out angle)) tbAngle.Text = "0.0";
                PlacementGuide.ClearCommand();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                Active.RunCommand("FDOTUPDATEALIGNMENT");
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void btnRemoveAssocation_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                PlacementGuide.ClearCommand();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void btnUnGroupLabels_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                PlacementGuide.ClearCommand();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                Active.RunCommand("FDOTUNGROUPLABEL");
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void btnConnectXref_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                PlacementGuide.ClearCommand();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                Active.RunCommand("FDOTCONNECTXREF");
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        private void tbAngle_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                double dblTest = 0.0;
                string input = e.Text;
                // e.Text holds only the newly typed characters, not the whole box, so each
                // keystroke is tested alone. For example, typing "a" gives an empty filtered
                // string that differs from the input, so the key is rejected; typing "5", "-" or
                // "." passes.
                string filtered = new string(input.Where(c => Char.IsDigit(c) || c == '-' || c == '.').ToArray());
                if (input != filtered) { e.Handled = true; return; }
                if (dblTest <= -360.0 || dblTest >= 360.0) { e.Handled = true; return; }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
                // Input is also rejected if the check throws.
                e.Handled = true;
            }
        }

        private void btnQuick_Click(object sender, RoutedEventArgs e)
        {
            // ShowModelessWindow leaves the drawing usable while the quick window is open; the
            // shared toolbox is hidden so only one of the two is visible.
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessWindow(PeltelinSigns.windowQuick);
            PeltelinSigns.toolboxPS.Visible = false;
        }
    }
}
