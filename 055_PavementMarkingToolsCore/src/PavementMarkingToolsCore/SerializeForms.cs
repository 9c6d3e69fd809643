/*
 * Saves and restores the pavement marking tool's user choices as an XML file. saveUIControls
 * copies text from the separation, striping, diverge and end-cap controls into one PMTSerialize
 * object, along with values held in Properties.Settings.Default, and WriteToXmlSettings then asks
 * for a path and serializes that object. loadUIControls runs the other way. It first loads the pay
 * item database and flattens its pavement marking pay items into payItems. It then deserializes
 * the file and puts each value back into a control or into Settings. For each saved pay item
 * display text, the part before the first dash is looked up as a pay item Id and added to that
 * combo's history, and the combo list is rebuilt.
 */
using PavementMarkingToolsCore;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace PavementMarkingToolsCore
{
    /// <summary>
    /// Flat XML shape of one saved settings file, written under the root element
    /// PavementMarkingSettings with one child element per property. Distances, angles, points and
    /// element ids are kept as strings exactly as typed or stored, so a round trip carries the text
    /// without parsing it; only the checkbox flags are bool.
    /// </summary>
    [Serializable()]
    [System.Xml.Serialization.XmlRoot("PavementMarkingSettings")]
    public class PMTSerialize
    {
        /// <summary>
        /// WriteToXmlSettings fills this in with today's date just before writing; loadUIControls
        /// does not read it back.
        /// </summary>
        [System.Xml.Serialization.XmlElement("Date")]
        public string Date { get; set; }

        [System.Xml.Serialization.XmlElement("SeparationPayitemDisplay")]
        public string SeparationPayitemDisplay { get; set; }

        [System.Xml.Serialization.XmlElement("SeparationDistance")]
        public string SeparationDistance { get; set; }

        [System.Xml.Serialization.XmlElement("SeparationAngle")]
        public string SeparationAngle { get; set; }

        [System.Xml.Serialization.XmlElement("SeparationAngleType")]
        public string SeparationAngleType { get; set; }

        [System.Xml.Serialization.XmlElement("SeparationPlacementMethod")]
        public string SeparationPlacementMethod { get; set; }
        [System.Xml.Serialization.XmlElement("userSeparationElement1Id")]
        public string userSeparationElement1Id { get; set; }

        [System.Xml.Serialization.XmlElement("userSeparationStartPoint")]
        public string userSeparationStartPoint { get; set; }

        [System.Xml.Serialization.XmlElement("userSeparationEndPoint")]
        public string userSeparationEndPoint { get; set; }

        [System.Xml.Serialization.XmlElement("userSeparationElement2Id")]
        public string userSeparationElement2Id { get; set; }

        /// <summary>
        /// Display text of the six striping pay item combos, 00 through 05; on load, the text
        /// before the first dash is looked up as a pay item Id.
        /// </summary>
        [System.Xml.Serialization.XmlElement("StripingPayItemDisplay00")]
        public string StripingPayItemDisplay00 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingPayItemDisplay01")]
        public string StripingPayItemDisplay01 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingPayItemDisplay02")]
        public string StripingPayItemDisplay02 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingPayItemDisplay03")]
        public string StripingPayItemDisplay03 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingPayItemDisplay04")]
        public string StripingPayItemDisplay04 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingPayItemDisplay05")]
        public string StripingPayItemDisplay05 { get; set; }

        [System.Xml.Serialization.XmlElement("userStripingMethod")]
        public string userStripingMethod { get; set; }

        [System.Xml.Serialization.XmlElement("StripingSpacing00")]
        public string StripingSpacing00 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingSpacing01")]
        public string StripingSpacing01 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingSpacing02")]
        public string StripingSpacing02 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingSpacing03")]
        public string StripingSpacing03 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingSpacing04")]
        public string StripingSpacing04 { get; set; }

        [System.Xml.Serialization.XmlElement("StripingSpacing05")]
        public string StripingSpacing05 { get; set; }

        /// <summary>
        /// There are five stripe flags, numbered 01 to 05, one fewer than the display and spacing
        /// slots 00 to 05; they pass through Settings userStripe01 to userStripe05, not through
        /// controls.
        /// </summary>
        [System.Xml.Serialization.XmlElement("StripeCheckBox01")]
        public bool StripeCheckBox01 { get; set; }

        [System.Xml.Serialization.XmlElement("StripeCheckBox02")]
        public bool StripeCheckBox02 { get; set; }

        [System.Xml.Serialization.XmlElement("StripeCheckBox03")]
        public bool StripeCheckBox03 { get; set; }

        [System.Xml.Serialization.XmlElement("StripeCheckBox04")]
        public bool StripeCheckBox04 { get; set; }

        [System.Xml.Serialization.XmlElement("StripeCheckBox05")]
        public bool StripeCheckBox05 { get; set; }

        [System.Xml.Serialization.XmlElement("MakeAllDistancesEqualCheckBox")]
        public bool MakeAllDistancesEqualCheckBox { get; set; }

        [System.Xml.Serialization.XmlElement("userStripeElementId")]
        public string userStripeElementId { get; set; }

        [System.Xml.Serialization.XmlElement("userStripeStartPoint")]
        public string userStripeStartPoint { get; set; }

        [System.Xml.Serialization.XmlElement("userStripeEndPoint")]
        public string userStripeEndPoint { get; set; }

        [System.Xml.Serialization.XmlElement("DivergePayitemDisplay")]
        public string DivergePayitemDisplay { get; set; }

        [System.Xml.Serialization.XmlElement("DivergeDistance")]
        public string DivergeDistance { get; set; }

        [System.Xml.Serialization.XmlElement("userDivergeType")]
        public string userDivergeType { get; set; }

        [System.Xml.Serialization.XmlElement("userDivergeMode")]
        public string userDivergeMode { get; set; }

        [System.Xml.Serialization.XmlElement("userDivergeElement1Id")]
        public string userDivergeElement1Id { get; set; }

        [System.Xml.Serialization.XmlElement("userDivergeStartPoint")]
        public string userDivergeStartPoint { get; set; }

        [System.Xml.Serialization.XmlElement("userDivergeEndPoint")]
        public string userDivergeEndPoint { get; set; }

        [System.Xml.Serialization.XmlElement("userDivergeElement2Id")]
        public string userDivergeElement2Id { get; set; }

        /// <summary>
        /// Saved from the same trimmed diverge start and end points as userDivergeStartPoint and
        /// userDivergeEndPoint; on load they are written to those settings last, so they decide the
        /// final value.
        /// </summary>
        [System.Xml.Serialization.XmlElement("LabelStartPointValueDWG")]
        public string LabelStartPointValueDWG { get; set; }

        [System.Xml.Serialization.XmlElement("LabelEndPointValueDWG")]
        public string LabelEndPointValueDWG { get; set; }

        /// <summary>
        /// Saved as "1.0" when the offset text box is empty.
        /// </summary>
        [System.Xml.Serialization.XmlElement("endCapUserOffsetDistance")]
        public string endCapUserOffsetDistance { get; set; }

        [System.Xml.Serialization.XmlElement("endCapPaintComboBoxSelection")]
        public string endCapPaintComboBoxSelection { get; set; }
    }

    /// <summary>
    /// Moves settings between the UI, Settings.Default and an XML file; one instance keeps the pay
    /// item list and the last-used settings object across calls.
    /// </summary>
    public class SerializeForms
    {
        /// <summary>
        /// Holds the values of the last loaded file; saveUIControls overwrites its properties in
        /// place and passes this same object to WriteToXmlSettings.
        /// </summary>
        private PMTSerialize pmtSerializer;
        /// <summary>
        /// Flattened pay items from the pavement marking categories, filled by InitPayItems and
        /// searched by FindPayItemByName. It is never cleared, so each load appends the same items
        /// again; lookups still return the first match.
        /// </summary>
        private List<Common.PayItem> payItems { get; set; }
        string FilterString = string.Empty;
        /// <summary>
        /// Deserialized pay item database; it stays null until InitPID succeeds, and InitPayItems
        /// reads it, so InitPID must run first.
        /// </summary>
        Common.PayitemDatabase pid = null;
        private string documentLocation = "";
        public SerializeForms()
        {
            pmtSerializer = new PMTSerialize();
            payItems = new List<Common.PayItem>();

        }

        /// <summary>
        /// Walks the category tree depth first: each category's subcategories are collected before
        /// its own pay items, so if category A contains B, B's items land in payItems ahead of A's.
        /// </summary>
        private void getCategories(List<Common.Category> cats)
        {
            foreach (var item in cats)
            {
                getCategories(item.Categories);
                getPayItems(item);
            }
        }
        /// <summary>
        /// Categories without a PayItems list are skipped rather than enumerated.
        /// </summary>
        private void getPayItems(Common.Category cat)
        {
            if (cat.PayItems == null) return;
            foreach (Common.PayItem item in cat.PayItems)
            {
                payItems.Add(item);
            }
        }

        /// <summary>
        /// Only top-level categories whose Title contains "Pavement Markings" (a case-sensitive
        /// match) are searched, along with everything nested below them.
        /// </summary>
        private void InitPayItems()
        {
            foreach (var item in pid.Categories)
            {
                if (item.Title.Contains("Pavement Markings"))
                {
                    getCategories(item.Categories);
                    getPayItems(item);
                }
            }
        }

        //--------------------------------------------------------------------------------------------------
        private bool InitPID()
        {
            // Returns false when the database path is empty or the file does not exist, leaving
            // pid unchanged; otherwise the whole file is deserialized into a new PayitemDatabase.
            documentLocation = PayItemDBUtility.GetPIDDatabaseLocation();
            if (documentLocation == string.Empty || !File.Exists(documentLocation))
            {
                return false;
            }

            XmlSerializer reader;
            using (System.IO.TextReader file = new StreamReader(documentLocation))
            {
                reader = new XmlSerializer(typeof(Common.PayitemDatabase));
                pid = (Common.PayitemDatabase)reader.Deserialize(file);
            }
            return true;
        }

        /// <summary>
        /// Matches on the pay item's attributes Id, ignoring case, not on its title, and returns
        /// null when nothing matches. Callers pass the text before the first dash of a display
        /// string.
        /// </summary>
        public Common.PayItem FindPayItemByName(string payitemtofind)
        {
            if (payItems == null)
            {
                Active.InfoMessage("The payItems list is not initialized.");
                return null;
            }
            return payItems.FirstOrDefault(item => item.attributes.Id.Equals(payitemtofind, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Turns a saved pay item id into a history entry. Unknown ids are ignored. Otherwise the
        /// item is wrapped in a PavementMarking and added to the given history type, settings are
        /// saved and reloaded, and the combo box is rebuilt from the history list the caller
        /// passes.
        /// </summary>
        private void UpdatePayitemComboHistory(string payitemtofind, mainuserform.HistoryType historyType, System.Windows.Controls.ComboBox comboBoxStripe, List<PavementMarking> stripePayItemHistory)
        {
            Common.PayItem SelVal = FindPayItemByName(payitemtofind);
            if (SelVal == null)
                return;
            PavementMarking pm = new PavementMarking(SelVal);
            mainuserform.AddPavementMarkingHistory(historyType, pm);
            Program.settings.SaveSettings();
            Program.settings.LoadSettings();
            FormLoader.stripingUC.UpdateStripingComboBox(comboBoxStripe, stripePayItemHistory, true);
        }

        /// <summary>
        /// Extracts the id part of a pay item display string. For example, "A1-B-C" gives "A1", and
        /// "A1" with no dash comes back whole. Nothing is trimmed, so a space before the dash stays
        /// in the result.
        /// </summary>
        public string GetStringUpToFirstDash(string input)
        {
            // Check if the input string is null or empty
            if (string.IsNullOrEmpty(input))
            {
                return string.Empty; // Return an empty string if input is invalid
            }

            // Find the index of the first dash
            int dashIndex = input.IndexOf('-');

            // If a dash is found, return the substring up to (but not including) the dash
            // Otherwise, return the entire string
            return dashIndex == -1 ? input : input.Substring(0, dashIndex);
        }

        // LOAD SETTINGS FROM FILE
        public void loadUIControls(StreamReader reader)
        {
            // The pay item database has to load first because the history updates below look pay
            // items up; if it cannot load, the file is not read at all and the UI is left as it
            // was. The reader is only read here, and closing it is left to the caller.
            if (!InitPID())
            {
                Active.InfoMessage("loadUIControls: Unable to get PID");
                return;
            }
            InitPayItems();
            // Deserializing replaces pmtSerializer, so any values from an earlier load or save are
            // discarded.
            XmlSerializer xml = new XmlSerializer(typeof(PMTSerialize));
            pmtSerializer = (PMTSerialize)xml.Deserialize(reader);


            // Each pay item combo gets the saved display text first. The history update then uses
            // the id before the first dash and rebuilds that combo's list; it does nothing further
            // when the id is not in payItems.
            FormLoader.separationUC.ComboBoxSeperatorStripe.Text = pmtSerializer.SeparationPayitemDisplay;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.SeparationPayitemDisplay), mainuserform.HistoryType.seperator, FormLoader.separationUC.ComboBoxSeperatorStripe, Program.settings.SeperatorPayItemHistory);

            // Element ids and points are not shown in controls; they go straight to
            // Settings.Default, where saveUIControls reads them back.
            Properties.Settings.Default.userSeparationElement1Id = pmtSerializer.userSeparationElement1Id;
            Properties.Settings.Default.userSeparationStartPoint = pmtSerializer.userSeparationStartPoint;
            Properties.Settings.Default.userSeparationEndPoint = pmtSerializer.userSeparationEndPoint;
            Properties.Settings.Default.userSeparationElement2Id = pmtSerializer.userSeparationElement2Id;

            FormLoader.separationUC.TextBoxDistanceBetweenStripes.Text = pmtSerializer.SeparationDistance;
            FormLoader.separationUC.TextBoxStripeAngle.Text = pmtSerializer.SeparationAngle;
            Properties.Settings.Default.userSeparationType = pmtSerializer.SeparationAngleType;
            Properties.Settings.Default.userSeparationMode = pmtSerializer.SeparationPlacementMethod;

            FormLoader.stripingUC.ComboBoxStripe00.Text = pmtSerializer.StripingPayItemDisplay00;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.StripingPayItemDisplay00), mainuserform.HistoryType.stripe00, FormLoader.stripingUC.ComboBoxStripe00, Program.settings.StripePayItemHistory00);
            FormLoader.stripingUC.ComboBoxStripe01.Text = pmtSerializer.StripingPayItemDisplay01;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.StripingPayItemDisplay01), mainuserform.HistoryType.stripe01, FormLoader.stripingUC.ComboBoxStripe01, Program.settings.StripePayItemHistory01);
            FormLoader.stripingUC.ComboBoxStripe02.Text = pmtSerializer.StripingPayItemDisplay02;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.StripingPayItemDisplay02), mainuserform.HistoryType.stripe02, FormLoader.stripingUC.ComboBoxStripe02, Program.settings.StripePayItemHistory02);
            FormLoader.stripingUC.ComboBoxStripe03.Text = pmtSerializer.StripingPayItemDisplay03;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.StripingPayItemDisplay03), mainuserform.HistoryType.stripe03, FormLoader.stripingUC.ComboBoxStripe03, Program.settings.StripePayItemHistory03);
            FormLoader.stripingUC.ComboBoxStripe04.Text = pmtSerializer.StripingPayItemDisplay04;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.StripingPayItemDisplay04), mainuserform.HistoryType.stripe04, FormLoader.stripingUC.ComboBoxStripe04, Program.settings.StripePayItemHistory04);
            FormLoader.stripingUC.ComboBoxStripe05.Text = pmtSerializer.StripingPayItemDisplay05;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.StripingPayItemDisplay05), mainuserform.HistoryType.stripe05, FormLoader.stripingUC.ComboBoxStripe05, Program.settings.StripePayItemHistory05);

            // Any method text containing "freeform", in any case, becomes "Freeform Line": a saved
            // "Freeform Arc" or "Freeform Stripe" loads as "Freeform Line", while "Alignment" is
            // kept as it is.
            if (pmtSerializer.userStripingMethod.Contains("freeform", StringComparison.OrdinalIgnoreCase))
            {
                Properties.Settings.Default.userStripingMethod = "Freeform Line";
            }
            else
            {
                Properties.Settings.Default.userStripingMethod = pmtSerializer.userStripingMethod;
            }

            Properties.Settings.Default.userStripeElementId = pmtSerializer.userStripeElementId;
            Properties.Settings.Default.userStripeStartPoint = pmtSerializer.userStripeStartPoint;
            Properties.Settings.Default.userStripeEndPoint = pmtSerializer.userStripeEndPoint;

            FormLoader.stripingUC.tbStripeSpacing00.Text = pmtSerializer.StripingSpacing00;
            FormLoader.stripingUC.tbStripeSpacing01.Text = pmtSerializer.StripingSpacing01;
            FormLoader.stripingUC.tbStripeSpacing02.Text = pmtSerializer.StripingSpacing02;
            FormLoader.stripingUC.tbStripeSpacing03.Text = pmtSerializer.StripingSpacing03;
            FormLoader.stripingUC.tbStripeSpacing04.Text = pmtSerializer.StripingSpacing04;
            FormLoader.stripingUC.tbStripeSpacing05.Text = pmtSerializer.StripingSpacing05;
            // The stripe flags and the equal-distances flag go to Settings, not to checkbox
            // controls.
            Properties.Settings.Default.userStripe01 = pmtSerializer.StripeCheckBox01;
            Properties.Settings.Default.userStripe02 = pmtSerializer.StripeCheckBox02;
            Properties.Settings.Default.userStripe03 = pmtSerializer.StripeCheckBox03;
            Properties.Settings.Default.userStripe04 = pmtSerializer.StripeCheckBox04;
            Properties.Settings.Default.userStripe05 = pmtSerializer.StripeCheckBox05;
            Properties.Settings.Default.userMakeAllDistancesEqual = pmtSerializer.MakeAllDistancesEqualCheckBox;

            FormLoader.divergeUC.ComboBoxChevronStripe.Text = pmtSerializer.DivergePayitemDisplay;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.DivergePayitemDisplay), mainuserform.HistoryType.chevron, FormLoader.divergeUC.ComboBoxChevronStripe, Program.settings.ChevronPayItemHistory);

            Properties.Settings.Default.userDivergeType = pmtSerializer.userDivergeType;
            Properties.Settings.Default.userDivergeMode = pmtSerializer.userDivergeMode;
            Properties.Settings.Default.userDivergeElement1Id = pmtSerializer.userDivergeElement1Id;
            Properties.Settings.Default.userDivergeEndPoint = pmtSerializer.userDivergeEndPoint;
            Properties.Settings.Default.userDivergeStartPoint = pmtSerializer.userDivergeStartPoint;
            Properties.Settings.Default.userDivergeElement2Id = pmtSerializer.userDivergeElement2Id;

            // These overwrite the diverge start and end points set just above with the label
            // values; a file written by saveUIControls holds the same trimmed text in both pairs.
            Properties.Settings.Default.userDivergeStartPoint = pmtSerializer.LabelStartPointValueDWG;
            Properties.Settings.Default.userDivergeEndPoint = pmtSerializer.LabelEndPointValueDWG;

            FormLoader.divergeUC.TextBoxDistanceBetweenStripes.Text = pmtSerializer.DivergeDistance;

            // The end-cap combo's text is left to the history update, which rebuilds its list from
            // the id of the saved selection.
            FormLoader.ecpUC.OffSetDistanceText.Text = pmtSerializer.endCapUserOffsetDistance;
            UpdatePayitemComboHistory(GetStringUpToFirstDash(pmtSerializer.endCapPaintComboBoxSelection), mainuserform.HistoryType.endCapPaint, FormLoader.ecpUC.EndCapPaintComboBox, Program.settings.EndCapPayItemHistory);

        }

        // SAVE SETTINGS TO FILE
        public void saveUIControls()
        {
            // Gathers the current state in the opposite direction to loadUIControls: visible text
            // comes from the controls, and everything the controls don't show comes from
            // Settings.Default. Nothing is validated, so empty or non-numeric text is saved as it
            // is, apart from the end-cap offset.
            pmtSerializer.SeparationPayitemDisplay = FormLoader.separationUC.ComboBoxSeperatorStripe.Text;
            pmtSerializer.SeparationDistance = FormLoader.separationUC.TextBoxDistanceBetweenStripes.Text;
            pmtSerializer.SeparationAngle = FormLoader.separationUC.TextBoxStripeAngle.Text;

            pmtSerializer.SeparationAngleType = Properties.Settings.Default.userSeparationType;
            pmtSerializer.SeparationPlacementMethod = Properties.Settings.Default.userSeparationMode;

            pmtSerializer.userSeparationElement1Id = Properties.Settings.Default.userSeparationElement1Id;
            pmtSerializer.userSeparationStartPoint = Properties.Settings.Default.userSeparationStartPoint;
            pmtSerializer.userSeparationEndPoint = Properties.Settings.Default.userSeparationEndPoint;
            pmtSerializer.userSeparationElement2Id = Properties.Settings.Default.userSeparationElement2Id;

            pmtSerializer.StripingPayItemDisplay00 = FormLoader.stripingUC.ComboBoxStripe00.Text;
            pmtSerializer.StripingPayItemDisplay01 = FormLoader.stripingUC.ComboBoxStripe01.Text;
            pmtSerializer.StripingPayItemDisplay02 = FormLoader.stripingUC.ComboBoxStripe02.Text;
            pmtSerializer.StripingPayItemDisplay03 = FormLoader.stripingUC.ComboBoxStripe03.Text;
            pmtSerializer.StripingPayItemDisplay04 = FormLoader.stripingUC.ComboBoxStripe04.Text;
            pmtSerializer.StripingPayItemDisplay05 = FormLoader.stripingUC.ComboBoxStripe05.Text;

            pmtSerializer.MakeAllDistancesEqualCheckBox = Properties.Settings.Default.userMakeAllDistancesEqual;

            pmtSerializer.StripingSpacing00 = FormLoader.stripingUC.tbStripeSpacing00.Text;
            pmtSerializer.StripingSpacing01 = FormLoader.stripingUC.tbStripeSpacing01.Text;
            pmtSerializer.StripingSpacing02 = FormLoader.stripingUC.tbStripeSpacing02.Text;
            pmtSerializer.StripingSpacing03 = FormLoader.stripingUC.tbStripeSpacing03.Text;
            pmtSerializer.StripingSpacing04 = FormLoader.stripingUC.tbStripeSpacing04.Text;
            pmtSerializer.StripingSpacing05 = FormLoader.stripingUC.tbStripeSpacing05.Text;

            pmtSerializer.StripeCheckBox01 = Properties.Settings.Default.userStripe01;
            pmtSerializer.StripeCheckBox02 = Properties.Settings.Default.userStripe02;
            pmtSerializer.StripeCheckBox03 = Properties.Settings.Default.userStripe03;
            pmtSerializer.StripeCheckBox04 = Properties.Settings.Default.userStripe04;
            pmtSerializer.StripeCheckBox05 = Properties.Settings.Default.userStripe05;
            // The striping method is read from its combo text, whereas loadUIControls restores it
            // into Settings userStripingMethod.
            pmtSerializer.userStripingMethod = FormLoader.stripingUC.ComboStripingMethod.Text;

            pmtSerializer.userStripeElementId = Properties.Settings.Default.userStripeElementId;
            pmtSerializer.userStripeStartPoint = Properties.Settings.Default.userStripeStartPoint;
            pmtSerializer.userStripeEndPoint = Properties.Settings.Default.userStripeEndPoint;

            pmtSerializer.DivergePayitemDisplay = FormLoader.divergeUC.ComboBoxChevronStripe.Text;
            pmtSerializer.DivergeDistance = FormLoader.divergeUC.TextBoxDistanceBetweenStripes.Text;

            pmtSerializer.userDivergeType = Properties.Settings.Default.userDivergeType;
            pmtSerializer.userDivergeMode = Properties.Settings.Default.userDivergeMode;
            pmtSerializer.userDivergeElement1Id = Properties.Settings.Default.userDivergeElement1Id;
            // The diverge points are trimmed on save, and the same trimmed values are repeated in
            // the label fields below.
            pmtSerializer.userDivergeEndPoint = Properties.Settings.Default.userDivergeEndPoint.Trim();
            pmtSerializer.userDivergeStartPoint = Properties.Settings.Default.userDivergeStartPoint.Trim();
            pmtSerializer.userDivergeElement2Id = Properties.Settings.Default.userDivergeElement2Id;

            pmtSerializer.LabelStartPointValueDWG = Properties.Settings.Default.userDivergeStartPoint.Trim();
            pmtSerializer.LabelEndPointValueDWG = Properties.Settings.Default.userDivergeEndPoint.Trim();
            // An empty end-cap offset is saved as "1.0", so reloading this file fills the box with
            // 1.0 instead of leaving it blank.
            if(!string.IsNullOrEmpty(FormLoader.ecpUC.OffSetDistanceText.Text))
                pmtSerializer.endCapUserOffsetDistance = FormLoader.ecpUC.OffSetDistanceText.Text;
            else
                pmtSerializer.endCapUserOffsetDistance = "1.0";
            pmtSerializer.endCapPaintComboBoxSelection = FormLoader.ecpUC.EndCapPaintComboBox.Text;

            // The file is written only if the user picks a path in the dialog; the properties
            // above are filled even when the dialog is cancelled.
            this.WriteToXmlSettings(pmtSerializer);
        }

        /// <summary>
        /// The type parameter named PMTSerialize hides the class of the same name, so the
        /// serializer is built for whatever type the caller passes; saveUIControls passes the
        /// PMTSerialize class through its pmtSerializer instance.
        /// </summary>
        public void WriteToXmlSettings<PMTSerialize>(PMTSerialize obj)
        {
            var selectedPath = "";
            var dlg = new SaveFileDialog();
            dlg.Filter = "Xml file (*.xml)|*.xml|All files (*.*)|*.*";
            // Cancelling the dialog writes nothing and returns without any message. An existing
            // file at the chosen path is overwritten.
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                selectedPath = dlg.FileName;
                XmlSerializer xml = new XmlSerializer(typeof(PMTSerialize));
                StreamWriter wr = new StreamWriter(selectedPath);
                // Date is set on the pmtSerializer field, not on obj; it reaches the file because
                // saveUIControls passes that same object. DateTime.Today is midnight of the
                // current day, formatted with the current culture.
                pmtSerializer.Date = DateTime.Today.ToString();
                xml.Serialize(wr, obj);
                wr.Close();
            }
        }
    }
}
