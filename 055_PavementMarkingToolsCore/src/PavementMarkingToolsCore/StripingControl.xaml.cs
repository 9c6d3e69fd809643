using System.Collections.Generic;
using System.Windows.Controls;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using PavementMarkingToolsCore.Drawing;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace PavementMarkingToolsCore
{
    /// <summary>
    /// The striping form: stripes 00 to 05, each with a pay item from its history and a spacing, drawn along a
    /// picked curve by DrawStriping.
    /// </summary>
    public partial class StripingControl : UserControl
    {
        public Alignment selAlignment;
        public Entity selectedEntity;
        public Entity selectedMatchEntity;
        public Entity selectedMatchEntity1;
        public Entity selectedMatchEntity2;
        public Entity selectedMatchEntity3;
        public Entity selectedMatchEntity4;
        public Entity selectedMatchEntity5;

        /// <summary>payItemNumber, when given, is selected in stripe 00's list if its history holds it.</summary>
        public StripingControl(string payItemNumber)
        {
            InitializeComponent();
            foreach (string method in StripingMethod.Names.All) ComboStripingMethod.Items.Add(method);
            foreach (string justification in StripingJustification.Names.All) ComboJustification.Items.Add(justification);
            for (int i = 0; i < 6; i++) UpdateStripingComboBox(Combo(i), History(i), false);
            if (!string.IsNullOrEmpty(payItemNumber))
                foreach (PavementMarking pm in History(0))
                    if (pm.Id == payItemNumber) ComboBoxStripe00.SelectedItem = pm;
        }

        private ComboBox Combo(int stripe) => stripe switch
        {
            0 => ComboBoxStripe00, 1 => ComboBoxStripe01, 2 => ComboBoxStripe02, 3 => ComboBoxStripe03, 4 => ComboBoxStripe04, _ => ComboBoxStripe05
        };

        private static List<PavementMarking> History(int stripe)
        {
            AppSettings s = Program.settings;
            List<PavementMarking> list = s == null ? null : stripe switch
            {
                0 => s.StripePayItemHistory00, 1 => s.StripePayItemHistory01, 2 => s.StripePayItemHistory02,
                3 => s.StripePayItemHistory03, 4 => s.StripePayItemHistory04, _ => s.StripePayItemHistory05
            };
            return list ?? new List<PavementMarking>();
        }

        /// <summary>An empty entry, then the history; the last entry is selected when selectLast, else the first.</summary>
        public void UpdateStripingComboBox(ComboBox comboBox, List<PavementMarking> history, bool selectLast)
        {
            comboBox.Items.Clear();
            comboBox.Items.Add(new PavementMarking { PayitemDisplay = "" });
            foreach (PavementMarking pm in history ?? new List<PavementMarking>()) comboBox.Items.Add(pm);
            comboBox.SelectedIndex = selectLast ? comboBox.Items.Count - 1 : 0;
        }

        /// <summary>Takes each stripe's pay item from its list, then draws by the striping method.</summary>
        private void ButtonDrawStripes_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            Program.Stripe00 = ComboBoxStripe00.SelectedItem as PavementMarking;
            Program.Stripe01 = ComboBoxStripe01.SelectedItem as PavementMarking;
            Program.Stripe02 = ComboBoxStripe02.SelectedItem as PavementMarking;
            Program.Stripe03 = ComboBoxStripe03.SelectedItem as PavementMarking;
            Program.Stripe04 = ComboBoxStripe04.SelectedItem as PavementMarking;
            Program.Stripe05 = ComboBoxStripe05.SelectedItem as PavementMarking;
            DrawStriping.DrawByMethod();
        }
    }
}
