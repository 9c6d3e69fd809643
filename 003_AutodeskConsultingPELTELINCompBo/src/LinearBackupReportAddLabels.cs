/*
 * A modal WinForms dialog that collects settings for placing labels in the active Civil drawing:
 * how objects are chosen (prompt or auto-select), the layer, text style, height, rotation and
 * horizontal alignment, an area-label flag, and the target alignment. On Load it sets captions
 * from resources and fills the dropdowns from the drawing through AcadUtils and CivilApplication,
 * and it closes with an error message when the drawing has no alignments. Callers read the choices
 * through read-only properties that look up combo text in name-to-ObjectId dictionaries, so those
 * values are only usable after Load has filled them. The _loading flag keeps the text-style
 * handler quiet while the combos are bound; Load then runs it once so the height box matches the
 * chosen style. Height and rotation can also be picked in the drawing while the dialog is hidden.
 */
namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.Text;
    using System.Windows.Forms;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Geometry;
    using Autodesk.AutoCAD.Runtime;
    using Autodesk.Civil.ApplicationServices;
    using Autodesk.Civil.DatabaseServices;
    using DBTransactionManager = Autodesk.AutoCAD.DatabaseServices.TransactionManager;
    using Point = System.Drawing.Point;

    /// <summary>
    /// The OK and Cancel buttons set DialogResult, so a caller using ShowDialog gets OK or Cancel
    /// back and then reads the properties below.
    /// </summary>
    public class LinearBackupReportAddLabels : Form
    {
        private System.Windows.Forms.Label textAlignmentLabel;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.RadioButton promptRadioButton;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.RadioButton autoSelectRadioButton;
        private System.Windows.Forms.ComboBox textStyleComboBox;
        private System.Windows.Forms.ComboBox textRotationComboBox;
        private System.Windows.Forms.ComboBox textAlignmentComboBox;
        private System.Windows.Forms.TextBox textHeightTextBox;
        private System.Windows.Forms.GroupBox selectionModeGroupBox;
        private System.Windows.Forms.Label textStyleLabel;
        private System.Windows.Forms.Label textHeightLabel;
        private System.Windows.Forms.Label textRotationLabel;
        private System.Windows.Forms.GroupBox textPropertiesGroupBox;
        private System.Windows.Forms.Label layerNameLabel;
        private System.Windows.Forms.ComboBox layerComboBox;
        private System.Windows.Forms.ComboBox alignmentComboBox;
        private System.Windows.Forms.Label alignmentLabel;
        private System.Windows.Forms.Button textRotationButton;
        private System.Windows.Forms.Button textHeightButton;
        private System.Windows.Forms.TextBox textRotationTextBox;
        private System.Windows.Forms.CheckBox addAreaLabelCheckBox;
        private System.Windows.Forms.ToolTip toolTip1;

        /// <summary>
        /// Stays true from construction until near the end of Load; while it is true,
        /// textStyleComboBox_SelectedIndexChanged returns at once, so binding the style list does
        /// not query style heights before the dialog is filled.
        /// </summary>
        private bool _loading = false;

        /// <summary>
        /// This dictionary holds the name of the alignment as the key and the value is the actual alignment object.
        /// </summary>
        private IDictionary<string, ObjectId> _alignmentDictionary = new Dictionary<string, ObjectId>();

        /// <summary>
        /// This dictionary holds the name of the layer as the key and the value is the actual layer table record object.
        /// </summary>
        private IDictionary<string, ObjectId> _layerDictionary = new Dictionary<string, ObjectId>();

        /// <summary>
        /// This dictionary holds the name of the text style as the key and the value is the actual text style object.
        /// </summary>
        private IDictionary<string, ObjectId> _textStyleDictionary = new Dictionary<string, ObjectId>();

        /// <summary>
        /// This dictionary holds the name of the text horizontal mode as the key and the value is the actual text horizontal mode.
        /// </summary>
        private IDictionary<string, TextHorizontalMode> _textAlignmentDictionary = new Dictionary<string, TextHorizontalMode>();

        private System.ComponentModel.IContainer components = null;

        public LinearBackupReportAddLabels()
        {
            // Set before InitializeComponent because that method wires SelectedIndexChanged, and
            // binding the style combo raises it.
            this._loading = true;
            this.InitializeComponent();
        }

        public bool AddAreaLabel
        {
            get { return this.addAreaLabelCheckBox.Checked; }
        }

        public ObjectId AlignmentId
        {
            // If the combo text is not a loaded alignment name, for instance when no alignment was
            // found and the combo is empty, the lookup throws KeyNotFoundException.
            get { return this._alignmentDictionary[this.alignmentComboBox.Text]; }
        }

        public bool AutoSelectObjects
        {
            get { return this.autoSelectRadioButton.Checked; }
        }

        public ObjectId LayerId
        {
            // The combo shows the Key of a sorted copy of _layerDictionary, so its text is always
            // a key of the unsorted dictionary used here.
            get { return this._layerDictionary[this.layerComboBox.Text]; }
        }

        public TextHorizontalMode TextAlignment
        {
            // Keys are enum names with their first four characters removed, so "Center" gives
            // TextHorizontalMode.TextCenter.
            get { return this._textAlignmentDictionary[this.textAlignmentComboBox.Text]; }
        }

        /// <summary>
        /// Defaults to "12.00" from LoadDropDowns, and is overwritten with the style's own height
        /// when the chosen text style has a non-zero height.
        /// </summary>
        public double TextHeight
        {
            get
            {
                try
                {
                    StringBuilder sb = new StringBuilder();
                    char c;
                    string sep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                    char[] s = this.textHeightTextBox.Text.ToCharArray();
                    // Keeps only digits and decimal marks, writing both '.' and the culture's
                    // separator as the culture's separator; every other character is dropped. In
                    // en-US "12.5 m" becomes "12.5", and in de-DE "12.5" becomes "12,5". A minus
                    // sign is dropped as well, so "-3" reads as 3.
                    for (int i = 0; i < s.Length; i++)
                    {
                        c = s[i];
                        if (char.IsNumber(c))
                        {
                            sb.Append(c);
                        }
                        else if (c == '.' || c.ToString() == sep)
                        {
                            sb.Append(sep);
                        }
                    }
                    double x = Convert.ToDouble(sb.ToString());
                    return x;
                }
                catch (System.Exception)
                {
                    // Rethrows the original exception with its stack trace, so callers see the
                    // FormatException or OverflowException from the conversion.
                    throw;
                }
            }
        }

        public double TextRotation
        {
            // Parsed with the current culture, a '.' taken as its decimal mark as in TextHeight, so
            // non-numeric text throws FormatException. The default "0.00" is set in LoadDropDowns.
            get { return double.Parse(this.textRotationTextBox.Text.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)); }
        }

        public ObjectId TextStyleId
        {
            // Same lookup rule as LayerId, against the unsorted style dictionary behind the sorted
            // combo source.
            get { return this._textStyleDictionary[this.textStyleComboBox.Text]; }
        }

        /// <summary>
        /// This function loads the current drawing's alignments into the combobox populating the correct information into the data structures.
        /// </summary>
        /// <returns>Returns a bool indicating whether alignments were found or not.</returns>
        public bool LoadAlignments()
        {
            bool found = false;
            CivilDocument doc = CivilApplication.ActiveDocument;
            // Only ids are fetched here; each one is opened inside the transaction below to read
            // its name.
            ObjectIdCollection alignmentIds = doc.GetAlignmentIds();

            using (Transaction t = AcadUtils.StartTransaction())
            {
                foreach (ObjectId oid in alignmentIds)
                {
                    // The as-cast skips any id that does not open as an Alignment.
                    Alignment a = t.GetObject(oid, OpenMode.ForRead) as Alignment;
                    if (a != null)
                    {
                        this.alignmentComboBox.Items.Add(a.Name);
                        // A second alignment with a name already added, or a second call of this
                        // method, makes Dictionary.Add throw ArgumentException.
                        this._alignmentDictionary.Add(a.Name, oid);
                    }
                }

                // Nothing is modified; committing just ends the read-only transaction.
                t.Commit();
            }
            if (this.alignmentComboBox.Items.Count > 0)
            {
                this.alignmentComboBox.SelectedIndex = 0;
                found = true;
            }
            else
            {
                // With no alignments, the combo and its label are disabled and false is returned;
                // Load then shows an error and closes the form.
                this.alignmentComboBox.Enabled = false;
                this.alignmentLabel.Enabled = false;
            }
            return found;
        }

        public bool LoadDropDowns()
        {
            // The initial true is always overwritten by the result of LoadAlignments.
            bool alignmentsFound = true;
            // The style combo is bound while _loading is still true, so its SelectionChanged
            // events do nothing here.
            this.LoadLayers();
            this.LoadTextStyles();
            this.LoadTextAlignments();
            alignmentsFound = this.LoadAlignments();

            // Defaults are written after the lists are filled; Load's later call of the style
            // handler may replace the height with the style's fixed height.
            this.textRotationTextBox.Text = "0.00";
            this.textHeightTextBox.Text = "12.00";
            return alignmentsFound;
        }

        public void LoadLabels()
        {
            //Load the strings from a resource file for localization
            this.Text = Resources.LinearBackupReportAddLabels_AddAreaLabels_Form_Text;
            this.promptRadioButton.Text = Resources.Application_Prompt_Select_Object;
            this.autoSelectRadioButton.Text = Resources.LinearBackupReportAddLabels_AutoSelect_RadioButton_Text;
            this.textStyleLabel.Text = Resources.LinearBackupReportAddLabels_TextStyle_Label_Text;
            this.textHeightLabel.Text = Resources.LinearBackupReportAddLabels_TextHeight_Label_Text;
            this.textRotationLabel.Text = Resources.LinearBackupReportAddLabels_TextRotation_Label_Text;
            this.textAlignmentLabel.Text = Resources.LinearBackupReportAddLabels_TextAlignment_Label_Text;
            // The checkbox reuses the same resource string as the form caption.
            this.addAreaLabelCheckBox.Text = Resources.LinearBackupReportAddLabels_AddAreaLabels_Form_Text;
            this.selectionModeGroupBox.Text = Resources.LinearBackupReportAddLabels_SelectionMethod_GroupBox_Text;
            this.layerNameLabel.Text = Resources.LinearBackupReportAddLabels_LayerName_Label_Text;
            this.alignmentLabel.Text = Resources.LinearBackupReportAddLabels_AlignmentName_Label_Text;
            this.okButton.Text = Resources.General_OK_Button_Text;
            this.cancelButton.Text = Resources.General_Cancel_Button_Text;
        }

        /// <summary>
        /// This function retrieves a list of all the layers in the current drawing and loads them into the dropdown box.
        /// </summary>
        public void LoadLayers()
        {
            this._layerDictionary = AcadUtils.GetLayers(true);
            // The sorted copy only orders the dropdown by the default string comparer; lookups in
            // LayerId go to _layerDictionary.
            SortedDictionary<string, ObjectId> sortedDictionary = new SortedDictionary<string, ObjectId>(this._layerDictionary);

            this.layerComboBox.DataSource = new BindingSource(sortedDictionary, null);
            this.layerComboBox.DisplayMember = "Key";
        }

        /// <summary>
        /// Loads a dropdown box with all possible text controls
        /// </summary>
        public void LoadTextAlignments()
        {
            // Each enum value is added under its name minus the first four characters, e.g.
            // TextLeft becomes "Left". Binding the data source selects the first entry, so an
            // alignment is always chosen.
            Array enums = Enum.GetValues(typeof(TextHorizontalMode));
            string temp;
            foreach (TextHorizontalMode thm in enums)
            {
                temp = thm.ToString().Remove(0, 4); // Removes the "Text" just for display purposes
                this._textAlignmentDictionary.Add(temp, thm);
            }

            this.textAlignmentComboBox.DataSource = new BindingSource(this._textAlignmentDictionary, null);
            this.textAlignmentComboBox.DisplayMember = "Key";
            this.textAlignmentComboBox.ValueMember = "Value";
        }

        /// <summary>
        /// This function retrieves a list of all the text styles in the current drawing and loads them into the dropdown box.
        /// It also then attempts to set the current select value to Standard if it exists.
        /// </summary>
        public void LoadTextStyles()
        {
            this._textStyleDictionary = AcadUtils.GetTextStyles();
            SortedDictionary<string, ObjectId> sortedDictionary = new SortedDictionary<string, ObjectId>(this._textStyleDictionary);

            // DisplayMember and ValueMember are set before DataSource, so SelectedValue is the
            // style's ObjectId and can be matched against standardStyleId below.
            this.textStyleComboBox.DisplayMember = "Key";
            this.textStyleComboBox.ValueMember = "Value";
            this.textStyleComboBox.DataSource = new BindingSource(sortedDictionary, null);

            ObjectId standardStyleId;
            // Prefers the "Standard" style when it exists; otherwise the first style in sorted
            // order is selected, and with no styles nothing is selected.
            if (sortedDictionary.TryGetValue("Standard", out standardStyleId))
            {
                this.textStyleComboBox.SelectedValue = standardStyleId;
            }
            else if (this.textStyleComboBox.Items.Count > 0)
            {
                this.textStyleComboBox.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// The alignment combo is OwnerDrawFixed, so every item is painted here: the background in
        /// normal or highlight colors, then the name shifted right by the icon width plus 4 pixels,
        /// then the icon at the left edge. With a 16-pixel icon the text starts at x = 20. The icon
        /// is drawn last so the background fill does not cover it.
        /// </summary>
        private void alignmentComboBox_DrawItem(object sender, DrawItemEventArgs e)
        {
            // Index is -1 when there is no item to draw, such as an empty list; nothing is painted
            // then.
            if (e.Index > -1)
            {
                string name = this.alignmentComboBox.Items[e.Index] as string;
                int imageWidth = Resources.alignment.Width;
                if ((e.State & DrawItemState.Selected) == 0)
                {
                    e.Graphics.FillRectangle(SystemBrushes.Window, e.Bounds);
                    e.Graphics.DrawString(name, this.Font, SystemBrushes.WindowText, new Point(imageWidth + 4, e.Bounds.Y));
                }
                else
                {
                    e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds);
                    e.Graphics.DrawString(name, this.Font, SystemBrushes.HighlightText, new Point(imageWidth + 4, e.Bounds.Y));
                }
                e.Graphics.DrawImage(Resources.alignment, new Point(e.Bounds.X, e.Bounds.Y));
            }
        }

        private void LinearBackupReportAddLabels_Load(object sender, EventArgs e)
        {
            // Order matters: captions first, then the dropdowns, and only after a successful load
            // is _loading cleared and the style handler run.
            this._loading = true;
            this.LoadLabels();
            if (!this.LoadDropDowns())
            {
                Program.ShowErrorMessage(Resources.LinearBackupReportAddLabels_NoAlignmentsFound_ErrorMessage_Text);
                this.Close();
                return;
            }

            LabelSettings ls = new LabelSettings();
            ls.LayerId = AcadUtils.GetLayerId("0");
            ls.Height = 12;
            ls.Rotation = 0;
            ls.TextHorizontalMode = TextHorizontalMode.TextCenter;
            ls.TextStyleId = AcadUtils.GetTextStyleId("");

            this._loading = false;
            // Runs the handler once by hand, as no selection change fires after _loading is
            // cleared; it ignores its arguments, so null is passed.
            this.textStyleComboBox_SelectedIndexChanged(null, null);
            this._loading = false;
            this.Visible = true;
        }

        private void GetTextHeight()
        {
            // Stays 0 and the text box is left unchanged when GetDistanceValue returns false.
            double magnitude = 0;
            // The dialog is hidden so the user can pick in the drawing. It is shown again when
            // the prompt ends.
            this.Hide();
            if (AcadUtils.GetDistanceValue(ref magnitude, Resources.LinearBackupReportAddLabels_TextHeight_Prompt_Text))
            {
                // TextHeight later re-parses this formatted text, keeping only its digits and
                // decimal marks.
                this.textHeightTextBox.Text = AcadUtils.FormatDistanceValue(magnitude);
            }
            this.Show();
        }

        private void GetTextRotation()
        {
            double rotation = 0;
            // The dialog is hidden for the drawing prompt and shown again when the prompt
            // ends.
            this.Hide();
            if (AcadUtils.GetRotationValue(ref rotation))
            {
                // TextRotation later reads this text with double.Parse, so it must be numeric in
                // the current culture once '.' is replaced.
                this.textRotationTextBox.Text = AcadUtils.FormatAngleValue(rotation);
            }
            this.Show();
        }

        private void textHeightButton_Click(object sender, EventArgs e)
        {
            this.GetTextHeight();
        }

        private void textRotationButton_Click(object sender, EventArgs e)
        {
            this.GetTextRotation();
        }

        /// <summary>
        /// When a text style is changed we need to check if its height is 0. If so then we should allow the user to set the height.
        /// If it does have a height we should set the height textbox to it and disable the control.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void textStyleComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!this._loading)
            {
                // The combo is bound to a sorted dictionary, so each item is a KeyValuePair; its
                // Key is used to look up the id in the unsorted dictionary.
                KeyValuePair<string, ObjectId> textStyle = (KeyValuePair<string, ObjectId>)this.textStyleComboBox.SelectedItem;
                ObjectId id = this._textStyleDictionary[textStyle.Key];
                double height = AcadUtils.GetTextStyleHeight(id);
                if (height != 0)
                {
                    this.textHeightLabel.Enabled = false;
                    this.textHeightTextBox.Enabled = false;
                    this.textHeightButton.Enabled = false;
                    // Written with the current culture, e.g. 2.5 becomes "2,5" in de-DE, which
                    // TextHeight accepts because it keeps the culture separator.
                    this.textHeightTextBox.Text = height.ToString();
                }
                else
                {
                    this.textHeightLabel.Enabled = true;
                    this.textHeightTextBox.Enabled = true;
                    // The text box keeps its previous value when a zero-height style is chosen, so
                    // a height taken from an earlier style remains until the user edits it.
                    this.textHeightButton.Enabled = true;
                }
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components holds the ToolTip created in InitializeComponent; the child controls are
            // disposed by the base Form.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.Visible = false;
            this.components = new System.ComponentModel.Container();
            this.textAlignmentLabel = new System.Windows.Forms.Label();
            this.okButton = new System.Windows.Forms.Button();
            this.promptRadioButton = new System.Windows.Forms.RadioButton();
            this.cancelButton = new System.Windows.Forms.Button();
            this.autoSelectRadioButton = new System.Windows.Forms.RadioButton();
            this.textStyleComboBox = new System.Windows.Forms.ComboBox();
            this.textRotationComboBox = new System.Windows.Forms.ComboBox();
            this.textAlignmentComboBox = new System.Windows.Forms.ComboBox();
            this.textHeightTextBox = new System.Windows.Forms.TextBox();
            this.selectionModeGroupBox = new System.Windows.Forms.GroupBox();
            this.textStyleLabel = new System.Windows.Forms.Label();
            this.textHeightLabel = new System.Windows.Forms.Label();
            this.textRotationLabel = new System.Windows.Forms.Label();
            this.textPropertiesGroupBox = new System.Windows.Forms.GroupBox();
            this.addAreaLabelCheckBox = new System.Windows.Forms.CheckBox();
            this.textRotationButton = new System.Windows.Forms.Button();
            this.textHeightButton = new System.Windows.Forms.Button();
            this.textRotationTextBox = new System.Windows.Forms.TextBox();
            this.layerNameLabel = new System.Windows.Forms.Label();
            this.layerComboBox = new System.Windows.Forms.ComboBox();
            this.alignmentComboBox = new System.Windows.Forms.ComboBox();
            this.alignmentLabel = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.selectionModeGroupBox.SuspendLayout();
            this.textPropertiesGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // textAlignmentLabel
            // 
            this.textAlignmentLabel.Location = new System.Drawing.Point(6, 77);
            this.textAlignmentLabel.Name = "textAlignmentLabel";
            this.textAlignmentLabel.Size = new System.Drawing.Size(128, 13);
            this.textAlignmentLabel.TabIndex = 0;
            this.textAlignmentLabel.Text = "textAlignmentLabel";
            this.textAlignmentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // okButton
            // 
            this.okButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Location = new System.Drawing.Point(192, 332);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 1;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            // 
            // promptRadioButton
            // 
            this.promptRadioButton.AutoSize = true;
            this.promptRadioButton.Location = new System.Drawing.Point(6, 19);
            this.promptRadioButton.Name = "promptRadioButton";
            this.promptRadioButton.Size = new System.Drawing.Size(175, 17);
            this.promptRadioButton.TabIndex = 2;
            this.promptRadioButton.TabStop = true;
            this.promptRadioButton.Text = "promptForSelectionRadioButton";
            this.promptRadioButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(273, 332);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 3;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // autoSelectRadioButton
            // 
            this.autoSelectRadioButton.AutoSize = true;
            this.autoSelectRadioButton.Checked = true;
            this.autoSelectRadioButton.Location = new System.Drawing.Point(6, 42);
            this.autoSelectRadioButton.Name = "autoSelectRadioButton";
            this.autoSelectRadioButton.Size = new System.Drawing.Size(123, 17);
            this.autoSelectRadioButton.TabIndex = 4;
            this.autoSelectRadioButton.TabStop = true;
            this.autoSelectRadioButton.Text = "selectAllRadioButton";
            this.autoSelectRadioButton.UseVisualStyleBackColor = true;
            // 
            // textStyleComboBox
            // 
            this.textStyleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.textStyleComboBox.FormattingEnabled = true;
            this.textStyleComboBox.Location = new System.Drawing.Point(140, 46);
            this.textStyleComboBox.Name = "textStyleComboBox";
            this.textStyleComboBox.Size = new System.Drawing.Size(188, 21);
            this.textStyleComboBox.TabIndex = 5;
            this.textStyleComboBox.SelectedIndexChanged += new System.EventHandler(this.textStyleComboBox_SelectedIndexChanged);
            // 
            // textRotationComboBox
            // 
            this.textRotationComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.textRotationComboBox.FormattingEnabled = true;
            this.textRotationComboBox.Location = new System.Drawing.Point(370, 73);
            this.textRotationComboBox.Name = "textRotationComboBox";
            this.textRotationComboBox.Size = new System.Drawing.Size(188, 21);
            this.textRotationComboBox.TabIndex = 6;
            // 
            // textAlignmentComboBox
            // 
            this.textAlignmentComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.textAlignmentComboBox.FormattingEnabled = true;
            this.textAlignmentComboBox.Location = new System.Drawing.Point(140, 73);
            this.textAlignmentComboBox.Name = "textAlignmentComboBox";
            this.textAlignmentComboBox.Size = new System.Drawing.Size(188, 21);
            this.textAlignmentComboBox.TabIndex = 7;
            // 
            // textHeightTextBox
            // 
            this.textHeightTextBox.Location = new System.Drawing.Point(140, 126);
            this.textHeightTextBox.Name = "textHeightTextBox";
            this.textHeightTextBox.Size = new System.Drawing.Size(159, 20);
            this.textHeightTextBox.TabIndex = 8;
            // 
            // selectionModeGroupBox
            // 
            this.selectionModeGroupBox.Controls.Add(this.promptRadioButton);
            this.selectionModeGroupBox.Controls.Add(this.autoSelectRadioButton);
            this.selectionModeGroupBox.Location = new System.Drawing.Point(12, 12);
            this.selectionModeGroupBox.Name = "selectionModeGroupBox";
            this.selectionModeGroupBox.Size = new System.Drawing.Size(334, 73);
            this.selectionModeGroupBox.TabIndex = 9;
            this.selectionModeGroupBox.TabStop = false;
            this.selectionModeGroupBox.Text = "selectionModeGroupBox";
            // 
            // textStyleLabel
            // 
            this.textStyleLabel.Location = new System.Drawing.Point(6, 50);
            this.textStyleLabel.Name = "textStyleLabel";
            this.textStyleLabel.Size = new System.Drawing.Size(128, 13);
            this.textStyleLabel.TabIndex = 11;
            this.textStyleLabel.Text = "textStyleLabel";
            this.textStyleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // textHeightLabel
            // 
            this.textHeightLabel.Location = new System.Drawing.Point(6, 130);
            this.textHeightLabel.Name = "textHeightLabel";
            this.textHeightLabel.Size = new System.Drawing.Size(128, 13);
            this.textHeightLabel.TabIndex = 12;
            this.textHeightLabel.Text = "textHeightLabel";
            this.textHeightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // textRotationLabel
            // 
            this.textRotationLabel.Location = new System.Drawing.Point(6, 104);
            this.textRotationLabel.Name = "textRotationLabel";
            this.textRotationLabel.Size = new System.Drawing.Size(128, 13);
            this.textRotationLabel.TabIndex = 13;
            this.textRotationLabel.Text = "textRotationLabel";
            this.textRotationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // textPropertiesGroupBox
            // 
            this.textPropertiesGroupBox.Controls.Add(this.addAreaLabelCheckBox);
            this.textPropertiesGroupBox.Controls.Add(this.textRotationButton);
            this.textPropertiesGroupBox.Controls.Add(this.textHeightButton);
            this.textPropertiesGroupBox.Controls.Add(this.textRotationTextBox);
            this.textPropertiesGroupBox.Controls.Add(this.layerNameLabel);
            this.textPropertiesGroupBox.Controls.Add(this.textStyleComboBox);
            this.textPropertiesGroupBox.Controls.Add(this.layerComboBox);
            this.textPropertiesGroupBox.Controls.Add(this.textAlignmentLabel);
            this.textPropertiesGroupBox.Controls.Add(this.textHeightLabel);
            this.textPropertiesGroupBox.Controls.Add(this.textRotationLabel);
            this.textPropertiesGroupBox.Controls.Add(this.textRotationComboBox);
            this.textPropertiesGroupBox.Controls.Add(this.textStyleLabel);
            this.textPropertiesGroupBox.Controls.Add(this.textAlignmentComboBox);
            this.textPropertiesGroupBox.Controls.Add(this.textHeightTextBox);
            this.textPropertiesGroupBox.Location = new System.Drawing.Point(12, 91);
            this.textPropertiesGroupBox.Name = "textPropertiesGroupBox";
            this.textPropertiesGroupBox.Size = new System.Drawing.Size(334, 186);
            this.textPropertiesGroupBox.TabIndex = 14;
            this.textPropertiesGroupBox.TabStop = false;
            this.textPropertiesGroupBox.Text = "Text Properties";
            // 
            // addAreaLabelCheckBox
            // 
            this.addAreaLabelCheckBox.AutoSize = true;
            this.addAreaLabelCheckBox.Location = new System.Drawing.Point(140, 153);
            this.addAreaLabelCheckBox.Name = "addAreaLabelCheckBox";
            this.addAreaLabelCheckBox.Size = new System.Drawing.Size(141, 17);
            this.addAreaLabelCheckBox.TabIndex = 20;
            this.addAreaLabelCheckBox.Text = "addAreaLabelCheckBox";
            this.addAreaLabelCheckBox.UseVisualStyleBackColor = true;
            // 
            // textRotationButton
            // 
            this.textRotationButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.textRotationButton.Image = Resources.select;
            this.textRotationButton.Location = new System.Drawing.Point(305, 99);
            this.textRotationButton.Name = "textRotationButton";
            this.textRotationButton.Size = new System.Drawing.Size(22, 23);
            this.textRotationButton.TabIndex = 19;
            this.toolTip1.SetToolTip(this.textRotationButton, Resources.LinearBackupReportAddLabels_TextRoation_Tooltip_Text);
            this.textRotationButton.UseVisualStyleBackColor = true;
            this.textRotationButton.Click += new System.EventHandler(this.textRotationButton_Click);
            // 
            // textHeightButton
            // 
            this.textHeightButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.textHeightButton.Image = Resources.select;
            this.textHeightButton.Location = new System.Drawing.Point(305, 125);
            this.textHeightButton.Name = "textHeightButton";
            this.textHeightButton.Size = new System.Drawing.Size(22, 23);
            this.textHeightButton.TabIndex = 18;
            this.toolTip1.SetToolTip(this.textHeightButton, Resources.LinearBackupReportAddLabels_TextHeight_Tooltip_Text);
            this.textHeightButton.UseVisualStyleBackColor = true;
            this.textHeightButton.Click += new System.EventHandler(this.textHeightButton_Click);
            // 
            // textRotationTextBox
            // 
            this.textRotationTextBox.Location = new System.Drawing.Point(140, 100);
            this.textRotationTextBox.Name = "textRotationTextBox";
            this.textRotationTextBox.Size = new System.Drawing.Size(159, 20);
            this.textRotationTextBox.TabIndex = 18;
            // 
            // layerNameLabel
            // 
            this.layerNameLabel.Location = new System.Drawing.Point(6, 23);
            this.layerNameLabel.Name = "layerNameLabel";
            this.layerNameLabel.Size = new System.Drawing.Size(128, 13);
            this.layerNameLabel.TabIndex = 15;
            this.layerNameLabel.Text = "layerLabel";
            this.layerNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // layerComboBox
            // 
            this.layerComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.layerComboBox.FormattingEnabled = true;
            this.layerComboBox.Location = new System.Drawing.Point(140, 19);
            this.layerComboBox.Name = "layerComboBox";
            this.layerComboBox.Size = new System.Drawing.Size(188, 21);
            this.layerComboBox.TabIndex = 14;
            // 
            // alignmentComboBox
            // 
            this.alignmentComboBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.alignmentComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.alignmentComboBox.FormattingEnabled = true;
            this.alignmentComboBox.Location = new System.Drawing.Point(12, 296);
            this.alignmentComboBox.Name = "alignmentComboBox";
            this.alignmentComboBox.Size = new System.Drawing.Size(334, 21);
            this.alignmentComboBox.TabIndex = 16;
            this.alignmentComboBox.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.alignmentComboBox_DrawItem);
            // 
            // alignmentLabel
            // 
            this.alignmentLabel.Location = new System.Drawing.Point(15, 280);
            this.alignmentLabel.Name = "alignmentLabel";
            this.alignmentLabel.Size = new System.Drawing.Size(132, 13);
            this.alignmentLabel.TabIndex = 17;
            this.alignmentLabel.Text = "alignmentLabel";
            this.alignmentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // LinearBackupReportAddLabels
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(361, 367);
            this.Controls.Add(this.alignmentComboBox);
            this.Controls.Add(this.alignmentLabel);
            this.Controls.Add(this.textPropertiesGroupBox);
            this.Controls.Add(this.selectionModeGroupBox);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.okButton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LinearBackupReportAddLabels";
            this.Text = "LinearBackupReportAddLabels";
            this.Load += new System.EventHandler(this.LinearBackupReportAddLabels_Load);
            this.selectionModeGroupBox.ResumeLayout(false);
            this.selectionModeGroupBox.PerformLayout();
            this.textPropertiesGroupBox.ResumeLayout(false);
            this.textPropertiesGroupBox.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
