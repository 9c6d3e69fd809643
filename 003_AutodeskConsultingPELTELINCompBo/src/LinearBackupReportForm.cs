/*
 * Collects a pay item database path and a selection mode in a fixed modal dialog. The constructor
 * pre-fills the path box from AcadCommands.RuntimeSettings.PayItemDatabase. A file picked through
 * the browse button is shown in the box and written back to that same setting. OK stays disabled
 * until the box names an existing file. Callers read AutoSelectObjects and DatabaseName after the
 * dialog closes. The alignment combo box is owner-drawn, with an icon beside each entry.
 */
using System;
using System.IO;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;


using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;

using Database = Autodesk.AutoCAD.DatabaseServices.Database;
using Point = System.Drawing.Point;


namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public class LinearBackupReportForm : System.Windows.Forms.Form
    {
        public LinearBackupReportForm()
        {
            InitializeComponent();
            // LoadLabels must follow InitializeComponent because it sets text on controls created
            // there; filling the path box raises TextChanged, so OK is enabled at once when the
            // stored path exists.
            LoadLabels();
        }

        public bool AutoSelectObjects
        {
            // True when Auto Select is checked, which InitializeComponent makes the default; false
            // means the prompt option was chosen.
            get { return selectAllRadioButton.Checked; }
        }

        public string DatabaseName
        {
            // Returns the box text as typed or picked; it is not checked here, since only OK's
            // enabled state depends on File.Exists.
            get { return databaseFileNameTextBox.Text; }
        }

        private void alignmentComboBox_DrawItem(object sender, System.Windows.Forms.DrawItemEventArgs e)
        {
            {
                // Draw background first
                String text = alignmentComboBox.Items[e.Index] as string;
                // Text is drawn at x = half the icon width plus 4, so a 16-pixel-wide icon puts
                // text at x = 12.
                int indent = Resources.alignment.Width / 2;

                // Unselected items use window colours and the selected item uses highlight
                // colours, matching the system theme.
                if ((e.State & DrawItemState.Selected) == 0)
                {
                    e.Graphics.FillRectangle(SystemBrushes.Window, e.Bounds);
                    e.Graphics.DrawString(text, this.Font, SystemBrushes.WindowText, new Point(indent + 4, e.Bounds.Y));
                }
                else
                {
                    e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds);
                    e.Graphics.DrawString(text, this.Font, SystemBrushes.HighlightText, new Point(indent + 4, e.Bounds.Y));
                }

                // Draw icon above text

                e.Graphics.DrawImage(Resources.alignment, new Point(e.Bounds.X, e.Bounds.Y));
            }
        }

        private void browseFileButton_Click(object sender, EventArgs e)
        {
            SelectDatabaseFile();
        }

        private void databaseFileNameTextBox_TextChanged(object sender, EventArgs e)
        {
            bool enabled = false;

            // Empty text skips the disk check; a path that does not exist, or that names a
            // directory (File.Exists returns false there), leaves OK disabled.
            if (databaseFileNameTextBox.Text.Length > 0)
            {
                if (System.IO.File.Exists(databaseFileNameTextBox.Text))
                {
                    enabled = true;
                }
            }

            okButton.Enabled = enabled;
        }

        public void LoadLabels()
        {
            this.Text =
                Resources.LinearBackupReport_LinearBackupReport_Form_Text;

            promptRadioButton.Text =
                Resources.Application_Prompt_Select_Object;

            selectAllRadioButton.Text =
                Resources.LinearBackupReportAddLabels_AutoSelect_RadioButton_Text;

            alignmentLabel.Text =
                Resources.LinearBackupReport_Alignment_Label_Text;

            okButton.Text =
                Resources.General_OK_Button_Text;

            cancelButton.Text =
                Resources.General_Cancel_Button_Text;

            databaseFilenameLabel.Text =
                Resources.LinearBackupReport_DatabaseFilename_Label_Text;

            // Only a non-empty stored path replaces the designer placeholder text in the box.
            if (!(string.IsNullOrEmpty(AcadCommands.RuntimeSettings.PayItemDatabase)))
            {
                databaseFileNameTextBox.Text = AcadCommands.RuntimeSettings.PayItemDatabase;
            }
        }

        protected void SelectDatabaseFile()
        {
            try
            {
                System.Windows.Forms.OpenFileDialog openDatabaseFileDialog =
                    new System.Windows.Forms.OpenFileDialog();

                openDatabaseFileDialog.Title =
                    Resources.LinearBackupReport_Select_Databse_OpenFileDialog_Title;

                openDatabaseFileDialog.Filter =
                    Resources.LinearBackupReport_SelectFilter_OpenFileDialog_Filter;

                if (openDatabaseFileDialog.ShowDialog() ==
                    System.Windows.Forms.DialogResult.OK)
                {
                    databaseFileNameTextBox.Text = openDatabaseFileDialog.FileName;

                    // The setting is updated only when the browse dialog returns OK; typing into
                    // the box directly does not change it.
                    AcadCommands.RuntimeSettings.PayItemDatabase = databaseFileNameTextBox.Text;
                }
            }
            catch (Exception)
            {
                // Any exception ends the method silently, and the box and setting keep whatever
                // they held at that point.
                return;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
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
            this.okButton = new System.Windows.Forms.Button();
            this.promptRadioButton = new System.Windows.Forms.RadioButton();
            this.cancelButton = new System.Windows.Forms.Button();
            this.selectAllRadioButton = new System.Windows.Forms.RadioButton();
            this.selectionModeGroupBox = new System.Windows.Forms.GroupBox();
            this.alignmentLabel = new System.Windows.Forms.Label();
            this.alignmentComboBox = new System.Windows.Forms.ComboBox();
            this.databaseFilenameLabel = new System.Windows.Forms.Label();
            this.databaseFileNameTextBox = new System.Windows.Forms.TextBox();
            this.browseFileButton = new System.Windows.Forms.Button();
            this.selectionModeGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // okButton
            // 
            this.okButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Enabled = false;
            this.okButton.Location = new System.Drawing.Point(233, 133);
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
            this.promptRadioButton.Size = new System.Drawing.Size(118, 17);
            this.promptRadioButton.TabIndex = 2;
            this.promptRadioButton.TabStop = true;
            this.promptRadioButton.Text = "Prompt for selection";
            this.promptRadioButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(314, 133);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 3;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // selectAllRadioButton
            // 
            this.selectAllRadioButton.AutoSize = true;
            this.selectAllRadioButton.Checked = true;
            this.selectAllRadioButton.Location = new System.Drawing.Point(6, 42);
            this.selectAllRadioButton.Name = "selectAllRadioButton";
            this.selectAllRadioButton.Size = new System.Drawing.Size(80, 17);
            this.selectAllRadioButton.TabIndex = 4;
            this.selectAllRadioButton.TabStop = true;
            this.selectAllRadioButton.Text = "Auto Select";
            this.selectAllRadioButton.UseVisualStyleBackColor = true;
            // 
            // selectionModeGroupBox
            // 
            this.selectionModeGroupBox.Controls.Add(this.promptRadioButton);
            this.selectionModeGroupBox.Controls.Add(this.selectAllRadioButton);
            this.selectionModeGroupBox.Location = new System.Drawing.Point(12, 12);
            this.selectionModeGroupBox.Name = "selectionModeGroupBox";
            this.selectionModeGroupBox.Size = new System.Drawing.Size(377, 73);
            this.selectionModeGroupBox.TabIndex = 9;
            this.selectionModeGroupBox.TabStop = false;
            this.selectionModeGroupBox.Text = "Selection Method";
            // 
            // alignmentLabel
            // 
            this.alignmentLabel.Location = new System.Drawing.Point(24, 233);
            this.alignmentLabel.Name = "alignmentLabel";
            this.alignmentLabel.Size = new System.Drawing.Size(128, 13);
            this.alignmentLabel.TabIndex = 11;
            this.alignmentLabel.Text = "alignmentLabel";
            this.alignmentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // alignmentComboBox
            // 
            this.alignmentComboBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.alignmentComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.alignmentComboBox.FormattingEnabled = true;
            this.alignmentComboBox.Location = new System.Drawing.Point(158, 230);
            this.alignmentComboBox.Name = "alignmentComboBox";
            this.alignmentComboBox.Size = new System.Drawing.Size(240, 21);
            this.alignmentComboBox.TabIndex = 5;
            this.alignmentComboBox.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.alignmentComboBox_DrawItem);
            // 
            // databaseFilenameLabel
            // 
            this.databaseFilenameLabel.Location = new System.Drawing.Point(15, 97);
            this.databaseFilenameLabel.Name = "databaseFilenameLabel";
            this.databaseFilenameLabel.Size = new System.Drawing.Size(128, 13);
            this.databaseFilenameLabel.TabIndex = 12;
            this.databaseFilenameLabel.Text = "databaseFilenameLabel";
            this.databaseFilenameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // databaseFileNameTextBox
            // 
            this.databaseFileNameTextBox.Location = new System.Drawing.Point(149, 93);
            this.databaseFileNameTextBox.Name = "databaseFileNameTextBox";
            this.databaseFileNameTextBox.Size = new System.Drawing.Size(210, 20);
            this.databaseFileNameTextBox.TabIndex = 13;
            this.databaseFileNameTextBox.TextChanged += new System.EventHandler(this.databaseFileNameTextBox_TextChanged);
            // 
            // browseFileButton
            // 
            this.browseFileButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.browseFileButton.Location = new System.Drawing.Point(365, 91);
            this.browseFileButton.Name = "browseFileButton";
            this.browseFileButton.Size = new System.Drawing.Size(24, 24);
            this.browseFileButton.TabIndex = 14;
            this.browseFileButton.Text = "...";
            this.browseFileButton.UseVisualStyleBackColor = true;
            this.browseFileButton.Click += new System.EventHandler(this.browseFileButton_Click);
            // 
            // LinearBackupReportForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(401, 168);
            this.Controls.Add(this.browseFileButton);
            this.Controls.Add(this.databaseFileNameTextBox);
            this.Controls.Add(this.databaseFilenameLabel);
            this.Controls.Add(this.alignmentComboBox);
            this.Controls.Add(this.selectionModeGroupBox);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.alignmentLabel);
            this.Controls.Add(this.okButton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LinearBackupReportForm";
            this.Text = "LinearBackupReport";
            this.selectionModeGroupBox.ResumeLayout(false);
            this.selectionModeGroupBox.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        /// <summary>
        /// okButton's DialogResult of OK closes the modal dialog when clicked; it starts disabled
        /// until the path check passes.
        /// </summary>
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.RadioButton promptRadioButton;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.RadioButton selectAllRadioButton;
        private System.Windows.Forms.GroupBox selectionModeGroupBox;
        private System.Windows.Forms.Label alignmentLabel;
        private System.Windows.Forms.ComboBox alignmentComboBox;
        private System.Windows.Forms.Label databaseFilenameLabel;
        private System.Windows.Forms.TextBox databaseFileNameTextBox;
        private System.Windows.Forms.Button browseFileButton;
        /// <summary>
        /// Disposed only when non-null; InitializeComponent here never assigns it.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
    }
}
