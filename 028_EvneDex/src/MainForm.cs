/*
 * Collects the inputs for drawing pay-item summary tables into the active AutoCAD drawing.
 * Browsing for an XML file reads the comma-separated county and financial-number header values
 * into two combo boxes. It keeps only counties found in Settings.CountyList and reformats each
 * number with Format_FPI. The optional sheet-set section loads a DST file through SSMWrapper and
 * lists its subsets. Choosing a subset or a template layout writes into the shared AutoCADSettings
 * object. The load button checks the inputs, then passes the XML path, the progress controls and a
 * LabelSheet built from the form to TableDrawingAutoCAD.DrawTables.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Geometry;
using ACSMCOMPONENTS25Lib;
using System.Xml;



namespace EvneDex
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Parallel to cboSubsets.Items: the combo index is used directly as an index into this
        /// list, so both are refilled together in btnLoadSSMPath_Click.
        /// </summary>
        List<AcSmSubset> subsets = new List<AcSmSubset>();
        private bool events_enabled = true;

        /// <summary>
        /// Shared state handed to TableDrawingAutoCAD; handlers store the sheet-set wrapper, the
        /// selected subset and the template layout name here before a load.
        /// </summary>
        private AutoCADSettings Settings = null;

        internal static string AssemblyLocation = "";
        internal static string AssemblyFolderPath = "";

        public MainForm()
        {
            InitializeComponent();
            Settings = new AutoCADSettings(ApplicationFolders.AppExecutable + "\\" + "Peltelin.TRNSport.xml");
            // Runs after InitializeComponent, so this title replaces the one assigned in the
            // designer.
            this.Text = "PELTELIN TRNS*port 01.26.00";
            toolStripStatusLabel1.Text = "";
        }

        //-----------------------------------------------------------------------------------------------------

        private void btnInputBrowse_Click(object sender, EventArgs e)
        {
            string ext = ".xml";


            // OpenFile returns an empty string when the dialog is cancelled, which leaves the
            // current selections untouched.
            string filename = OpenFile(ext);
            if (filename == "")
            {
                return;
            }

            XmlDocument data = new XmlDocument();
            try
            {
                data.Load(filename);
                string counties = XmlUtility.GetInnerText(data, "/ItemsQuantityDataSet/HeaderInfo/CNTY1").Trim();
                string pcn      = XmlUtility.GetInnerText(data, "/ItemsQuantityDataSet/HeaderInfo/PCN").Trim();

                // The checks throw before the combos are cleared, so a rejected file shows its
                // message in the catch and keeps the previous county and number lists.
                if (counties == "")
                {
                    throw new Exception("Selected XML document has no County specified.");
                }
                if (pcn == "")
                {
                    throw new Exception("Selected XML document has no Financial Number specified.");
                }

                string[] countylist = counties.Split(',');
                string[] pcnlist    = pcn.Split(',');

                // cleanup data
                cboCounty.SelectedIndex = -1;
                cboCounty.Items.Clear();

                foreach (string countystr in countylist)
                {
                    // Names are upper-cased and the two "ST" forms get a period so they can match
                    // Settings.CountyList, e.g. "st johns" becomes "ST JOHNS" and then "ST.
                    // JOHNS".
                    string count = countystr.Trim().ToUpper();
                    if (count == "ST JOHNS")
                    {
                        count = "ST. JOHNS";
                    }
                    if (count == "ST LUCIE")
                    {
                        count = "ST. LUCIE";
                    }
                    // Counties not in the list are dropped silently; if none match, the combo
                    // stays empty and a later load stops with "County not selected."
                    if (ValidateCounty(count) == true)
                    {
                        cboCounty.Items.Add(count);
                    }
                    
                }
                // A choice is preselected only when exactly one county survived.
                if (cboCounty.Items.Count == 1)
                {
                    cboCounty.SelectedIndex = 0;
                }

                cboFinancialNumber.SelectedIndex = -1;
                cboFinancialNumber.Items.Clear();

                foreach (string pcnstr in pcnlist)
                {
                    string pcnString = pcnstr.Trim();
                    // Format_FPI shifts this position for each dash it inserts, but the adjusted
                    // value is not used here.
                    int positionFPI = pcnString.Length - 1;
                    cboFinancialNumber.Items.Add(Format_FPI(pcnString, ref positionFPI));
                }


                if (cboFinancialNumber.Items.Count == 1)
                {
                    cboFinancialNumber.SelectedIndex = 0;
                }

                // The path is stored only after both lists were rebuilt, so a failing file does
                // not replace the previous path.
                txtinputfile.Text = filename;
                txtSheetTitle1.Text = "SUMMARY OF PAY ITEMS";
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "PELTELIN TRNS*port");
                return;
            }

        }

        /// <summary>
        /// Exact comparison of the upper-cased name with each list entry; an entry stored in
        /// another case never matches.
        /// </summary>
        private bool ValidateCounty(string county)
        {
            foreach (string line in Settings.CountyList)
            {
                if (county.ToUpper() == line)
                {
                    return true;
                }
            }
            return false;
        }

        //-----------------------------------------------------------------------------------------------------
        private void btnLoadSummary_Click(object sender, EventArgs e)
        {
            // Tracks whether the drawing step threw, so the success message appears only after a
            // clean run.
            bool result = true;
            try
            {
                if (txtinputfile.Text.Trim() == "")
                {
                    MessageBox.Show("Input XML file not selected.", "PELTELIN TRNS*port");
                    return;
                }

                if (File.Exists(txtinputfile.Text) == false)
                {
                    MessageBox.Show("Input XML file not found.", "PELTELIN TRNS*port");
                    return;
                }

                // Sheet-set inputs are required only when the checkbox is on; a blank sheet number
                // or title is replaced by its default in the text box itself.
                if (chkLabelSheet.Checked == true)
                {
                    if (txtSSMPath.Text.Trim() == "")
                    {
                        MessageBox.Show("Sheet Set DST file not selected.", "PELTELIN TRNS*port");
                        return;
                    }

                    if (File.Exists(txtSSMPath.Text) == false)
                    {
                        MessageBox.Show("Sheet Set DST file not found.", "PELTELIN TRNS*port");
                        return;
                    }
                    if (txtSheetNumber.Text.Trim() == "")
                    {
                        txtSheetNumber.Text = "1";
                    }
                    if (txtSheetTitle1.Text.Trim() == "")
                    {
                        txtSheetTitle1.Text = "SUMMARY OF PAY ITEMS";
                    }

                    // Only the combo text is checked; the subset object itself comes from
                    // Settings.SelectedSubset, set in cboSubsets_SelectedIndexChanged.
                    if (cboSubsets.Text.Trim() == "")
                    {
                        MessageBox.Show("Sheet Subset not selected.", "PELTELIN TRNS*port");
                        return;
                    }
                }

                string county_name = cboCounty.Text.Trim();
                if (county_name == "")
                {
                    MessageBox.Show("County not selected.", "PELTELIN TRNS*port");
                    return;
                }
                string financial_number = cboFinancialNumber.Text.Trim();
                if (financial_number == "")
                {
                    MessageBox.Show("Financial Number not selected.", "PELTELIN TRNS*port");
                    return;
                }

                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                // DWGTITLED is 0 for a drawing that has never been saved; this check runs before
                // the form is disabled.
                object o = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DWGTITLED");
                if (Convert.ToInt16(o) == 0)
                {
                    MessageBox.Show("Drawing file is untitled and must be saved first.", "PELTELIN TRNS*port");
                    return;
                }
                
                // The form is disabled and DoEvents lets the progress bar paint before the long
                // DrawTables call blocks the UI thread.
                this.Enabled = false;
                btnLoadSummary.Visible = false;
                toolStripProgressBar1.Visible = true;
                System.Windows.Forms.Application.DoEvents();

                TableDrawingAutoCAD draw = new TableDrawingAutoCAD(Settings);
                // GetSheetSettings runs here, after the defaults above were written into the text
                // boxes.
                draw.DrawTables(txtinputfile.Text, toolStripProgressBar1, toolStripStatusLabel1, GetSheetSettings(), county_name, financial_number);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "PELTELIN TRNS*port");
                result = false;
            }
            // Runs after both success and failure of the drawing step and re-enables the form; the
            // validation returns above exit before the form was ever disabled, so they skip it.
            try
            {
                toolStripProgressBar1.Value = 0;
                toolStripProgressBar1.Visible = false;
                btnLoadSummary.Visible = true;
                toolStripStatusLabel1.Text = "";
                this.Enabled = true;

                if (result == true)
                {
                    MessageBox.Show("Finished loading Pay Items", "PELTELIN TRNS*port");
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "PELTELIN TRNS*port");

            }
        }

        /// <summary>
        /// NewSheetNumber is the parsed number without its prefix, e.g. "A12" gives prefix "A",
        /// SheetNumber 12 and NewSheetNumber "12".
        /// </summary>
        private LabelSheet GetSheetSettings()
        {
            LabelSheet Sheet = new LabelSheet();
            Sheet.County = cboCounty.Text;
            Sheet.FinancialNumber = cboFinancialNumber.Text;
            SplitPrefixAndNumber(Sheet);
            Sheet.SheetTitle = txtSheetTitle1.Text.Trim();
            Sheet.LabelSheetChecked = chkLabelSheet.Checked;
            Sheet.NewSheetNumber = Sheet.SheetNumber.ToString();
            return Sheet;
        }

        //-----------------------------------------------------------------------------------------------------
        private string OpenFile(string extension)
        {
            // preprocess the extension (make sure it's in the format ".XXX")
            if (!extension.StartsWith("."))
                extension = "." + extension;

            // get just the XXX part of the extension
            string extLabel = extension.TrimStart('.');

            // show a file selection dialog
            OpenFileDialog ofd = new OpenFileDialog();
            ofd.Title = "Please select a " + extension + " file";
            // For "dst" this gives "dst files (*.dst)|*.dst|All files (*.*)|*.*".
            ofd.Filter = extLabel + " files (*" + extension + ")|*" + extension + "|All files (*.*)|*.*";

            // if the user successfully selects a file, return the filename
            DialogResult res = ofd.ShowDialog();
            if (res == DialogResult.OK || res == DialogResult.Yes)
                return ofd.FileName;

            // if the user did not select a file, return an empty string
            return "";
        }

        /// <summary>
        /// Strips dashes and spaces, then rebuilds the digits with a dash before indexes 6, 7 and
        /// 9, keeping at most 11 characters; "123456-1-52-01" becomes "12345615201" and then
        /// "123456-1-52-01" again. pos rises by one per inserted dash, and any exception yields an
        /// empty string.
        /// </summary>
        internal string Format_FPI(string inVal, ref int pos)
        {
            string strVal = "";

            try
            {
                string tmpStr = "";

                for (int i = 0; i < inVal.Length; i++)
                {
                    if (inVal.Substring(i, 1) != "-" && inVal.Substring(i, 1) != " ")
                        tmpStr = tmpStr + inVal.Substring(i, 1);
                }

                for (int i = 0; i < tmpStr.Length; i++)
                {
                    // The dash goes in before the character at that index, so it lands after the
                    // 6th, 7th and 9th characters.
                    switch (i)
                    {
                        case 6:
                        case 7:
                        case 9:

                            pos = pos + 1;
                            strVal = strVal + "-";
                            break;
                    }
                    // Characters from index 11 on are discarded.
                    if (i > 10)
                    {
                        break;
                    }
                    strVal = strVal + tmpStr.Substring(i, 1);

                }
            }
            catch
            {
                strVal = "";
            }

            // The caller passes Length - 1, which is -1 for an empty number, so it is raised to 0.
            if (pos < 0)
            {
                pos = 0;
            }

            return strVal;

        }

        /// <summary>
        /// True only for the ASCII characters '0' to '9'.
        /// </summary>
        private bool numerical(char tfn)
        {
            string temp_str = "0123456789";

            for (int loop = 0; loop <= 9; loop++)
            {
                if (temp_str[loop] == tfn)
                    return true;
            }

            return false;
        }

        //-----------------------------------------------------------------------------------------------------
        private void PopulateLayoutsCbo()
        {
            // Cleared first because this runs each time the form is shown, which would otherwise
            // add the names again.
            cboLayouts.Items.Clear();
            LayoutList list = new LayoutList();
            List <Layout> layouts = list.GetLayoutsPaperSpace();
            foreach (Layout layout in layouts)
            {
                cboLayouts.Items.Add(layout.LayoutName);
            }
        }

        /// <summary>
        /// Finds the last non-digit and splits there: "12" gives prefix "" and 12, "SP-3" gives
        /// "SP-" and 3, and "A" gives "A" and 1. A digit run too large for int makes int.Parse
        /// throw, which the load handler catches and shows.
        /// </summary>
        private void SplitPrefixAndNumber(LabelSheet sheet)
        {
            string number = txtSheetNumber.Text.Trim();
            sheet.SheetPrefixAndNumber = number;
            int idx = -1;
            
            for (int i = number.Length - 1; i >= 0; i--)
            {
                if (char.IsNumber(number[i]) == false)
                {
                    idx = i;
                    break;
                }
            }
            // Empty text is possible when the sheet-set checkbox is off, since the default "1" is
            // filled in only when it is on.
            if (number.Length == 0)
            {
                sheet.SheetNumberPrefix   = "";
                sheet.SheetNumber = 1;
            }
            else if (idx == number.Length - 1)
            {
              //  number is all Prefix, no numeric
                sheet.SheetNumberPrefix   = number;
                sheet.SheetNumber         = 1;
            }
            else if (idx == -1)
            {
                // no prefix, all numeric
                sheet.SheetNumberPrefix   = "";
                sheet.SheetNumber         = int.Parse(number);
            }
            else
            {
                sheet.SheetNumberPrefix   = number.Substring(0, idx + 1);
                sheet.SheetNumber         = int.Parse(number.Substring(idx + 1));
            }
        }

        private void chkLabelSheet_CheckedChanged(object sender, EventArgs e)
        {
            // Enabling follows the checkbox so the sheet-set fields are editable only when sheets
            // are to be added.
            grpLabelSheet.Enabled = chkLabelSheet.Checked;
        }

        private void btnLoadSSMPath_Click(object sender, EventArgs e)
        {
            string filename = this.OpenFile("dst");
            // Also covers a cancelled dialog, because the empty name returned by OpenFile does not
            // exist.
            if (File.Exists(filename) == false)
                return;
            txtSSMPath.Text = filename;
            // The new wrapper replaces the previous one, and the old subset selection is cleared
            // because it came from the previous sheet set.
            SSMWrapper wrapper = new SSMWrapper();
            wrapper.Load(filename);    
            Settings.ssm_wrapper = wrapper;
            subsets.Clear();
            Settings.SelectedSubset = null;
            cboSubsets.Items.Clear();
            // Items are added in list order, so each combo index matches the same index in
            // subsets.
            subsets = wrapper.GetSubsets();
            foreach (AcSmSubset subset in subsets)
            {
                cboSubsets.Items.Add(subset.GetName());
            }
        }

        private void cboSubsets_SelectedIndexChanged(object sender, EventArgs e)
        {

            int idx = cboSubsets.SelectedIndex;
            // Guards against index -1 after the combo is cleared and against an index past the end
            // of the list.
            if (idx >= 0 && idx <= subsets.Count - 1 && subsets.Count > 0)
            {
                Settings.SelectedSubset = subsets[idx];
            }
        }

        private void cboLayouts_SelectedIndexChanged(object sender, EventArgs e)
        {

            // Ignores a cleared or blank selection so an existing template name is not
            // overwritten.
            if (cboLayouts.SelectedItem == null || cboLayouts.SelectedItem.ToString() == "")
                return; 

            Settings.template_name = cboLayouts.SelectedItem.ToString();
        }

        private void MainForm_VisibleChanged(object sender, EventArgs e)
        {
            // The layouts are reloaded on every show so the list matches the drawing that is
            // active at that moment, and the saved template name is then reselected.
            if (!Visible) return;

            PopulateLayoutsCbo();
            cboLayouts.SelectedItem = Settings.template_name;
        }
    }
    //-----------------------------------------------------------------------------------------------------

}
