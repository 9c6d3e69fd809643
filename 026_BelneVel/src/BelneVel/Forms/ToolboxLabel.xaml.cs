using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelneVel.Forms
{
    /// <summary>
    /// The palette's Labels tab: what the labels show, their layers, and the label commands.
    /// </summary>
    public partial class ToolboxLabel : UserControl
    {
        public ToolboxLabel()
        {
            InitializeComponent();
            SetLayers();
        }

        /// <summary>
        /// Fills the layer boxes from the drawing and the text style box from its text styles.
        /// </summary>
        public void SetLayers()
        {
            try
            {
                List<string> layers = PeltelinSigns.LayersToList().OrderBy(x => x, new Common.Forms.NaturalStringComparer()).ToList();
                foreach (ComboBox box in new[] { cbPanelLayer, cbPostLayer, cbPostCountLayer })
                {
                    object selected = box.SelectedItem;
                    box.Items.Clear();
                    foreach (string layer in layers) box.Items.Add(layer);
                    box.SelectedItem = selected;
                }
                cbTextStyle.Items.Clear();
                foreach (string style in LabelUtility.GetTextStylesList()) cbTextStyle.Items.Add(style);
                cbTextStyle.SelectedItem = Properties.Settings.Default.userLabelTextStyle;
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void buttonPanelLabel_Click(object sender, RoutedEventArgs e) => Active.ExecCommand("FDOTPANELLABEL");

        private void buttonPostLabel_Click(object sender, RoutedEventArgs e) => Active.ExecCommand("FDOTPOSTLABEL");

        private void buttonPostCount_Click(object sender, RoutedEventArgs e) => Active.ExecCommand("FDOTPOSTLABELCOUNT");
    }
}
