namespace EvneDex
{
    public partial class MainForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            btnInputBrowse = new System.Windows.Forms.Button();
            txtinputfile = new System.Windows.Forms.TextBox();
            lbleinputfile = new System.Windows.Forms.Label();
            lblcounty = new System.Windows.Forms.Label();
            cboCounty = new System.Windows.Forms.ComboBox();
            cboFinancialNumber = new System.Windows.Forms.ComboBox();
            lblfinancial = new System.Windows.Forms.Label();
            cboLayouts = new System.Windows.Forms.ComboBox();
            lblLayouts = new System.Windows.Forms.Label();
            chkLabelSheet = new System.Windows.Forms.CheckBox();
            grpLabelSheet = new System.Windows.Forms.GroupBox();
            txtSheetNumber = new System.Windows.Forms.TextBox();
            label3 = new System.Windows.Forms.Label();
            label2 = new System.Windows.Forms.Label();
            txtSheetTitle1 = new System.Windows.Forms.TextBox();
            label1 = new System.Windows.Forms.Label();
            cboSubsets = new System.Windows.Forms.ComboBox();
            btnLoadSSMPath = new System.Windows.Forms.Button();
            txtSSMPath = new System.Windows.Forms.TextBox();
            lblSSMPath = new System.Windows.Forms.Label();
            btnLoadSummary = new System.Windows.Forms.Button();
            statusStrip1 = new System.Windows.Forms.StatusStrip();
            toolStripProgressBar1 = new System.Windows.Forms.ToolStripProgressBar();
            toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
            grpLabelSheet.SuspendLayout();
            statusStrip1.SuspendLayout();
            SuspendLayout();
            // 
            // btnInputBrowse
            // 
            btnInputBrowse.Location = new System.Drawing.Point(397, 18);
            btnInputBrowse.Name = "btnInputBrowse";
            btnInputBrowse.Size = new System.Drawing.Size(75, 23);
            btnInputBrowse.TabIndex = 0;
            btnInputBrowse.Text = "Browse...";
            btnInputBrowse.UseVisualStyleBackColor = true;
            btnInputBrowse.Click += new System.EventHandler(this.btnInputBrowse_Click);
            // 
            // txtinputfile
            // 
            txtinputfile.Location = new System.Drawing.Point(117, 20);
            txtinputfile.Name = "txtinputfile";
            txtinputfile.Size = new System.Drawing.Size(275, 23);
            txtinputfile.TabIndex = 1;
            // 
            // lbleinputfile
            // 
            lbleinputfile.AutoSize = true;
            lbleinputfile.Location = new System.Drawing.Point(57, 23);
            lbleinputfile.Name = "lbleinputfile";
            lbleinputfile.Size = new System.Drawing.Size(59, 15);
            lbleinputfile.TabIndex = 2;
            lbleinputfile.Text = "Input File:";
            // 
            // lblcounty
            // 
            lblcounty.AutoSize = true;
            lblcounty.Location = new System.Drawing.Point(67, 52);
            lblcounty.Name = "lblcounty";
            lblcounty.Size = new System.Drawing.Size(49, 15);
            lblcounty.TabIndex = 3;
            lblcounty.Text = "County:";
            // 
            // cboCounty
            // 
            cboCounty.FormattingEnabled = true;
            cboCounty.Location = new System.Drawing.Point(117, 49);
            cboCounty.Name = "cboCounty";
            cboCounty.Size = new System.Drawing.Size(162, 23);
            cboCounty.TabIndex = 4;
            // 
            // cboFinancialNumber
            // 
            cboFinancialNumber.FormattingEnabled = true;
            cboFinancialNumber.Location = new System.Drawing.Point(117, 78);
            cboFinancialNumber.Name = "cboFinancialNumber";
            cboFinancialNumber.Size = new System.Drawing.Size(162, 23);
            cboFinancialNumber.TabIndex = 6;
            // 
            // lblfinancial
            // 
            lblfinancial.AutoSize = true;
            lblfinancial.Location = new System.Drawing.Point(12, 81);
            lblfinancial.Name = "lblfinancial";
            lblfinancial.Size = new System.Drawing.Size(104, 15);
            lblfinancial.TabIndex = 5;
            lblfinancial.Text = "Financial Number:";
            // 
            // cboLayouts
            // 
            cboLayouts.FormattingEnabled = true;
            cboLayouts.Location = new System.Drawing.Point(117, 107);
            cboLayouts.Name = "cboLayouts";
            cboLayouts.Size = new System.Drawing.Size(162, 23);
            cboLayouts.TabIndex = 8;
            cboLayouts.SelectedIndexChanged += new System.EventHandler(cboLayouts_SelectedIndexChanged);
            // 
            // lblLayouts
            // 
            lblLayouts.AutoSize = true;
            lblLayouts.Location = new System.Drawing.Point(19, 110);
            lblLayouts.Name = "lblLayouts";
            lblLayouts.Size = new System.Drawing.Size(98, 15);
            lblLayouts.TabIndex = 7;
            lblLayouts.Text = "Template Layout:";
            // 
            // chkLabelSheet
            // 
            chkLabelSheet.AutoSize = true;
            chkLabelSheet.Location = new System.Drawing.Point(18, 22);
            chkLabelSheet.Name = "chkLabelSheet";
            chkLabelSheet.Size = new System.Drawing.Size(150, 19);
            chkLabelSheet.TabIndex = 9;
            chkLabelSheet.Text = "Add Sheets to Sheet Set";
            chkLabelSheet.UseVisualStyleBackColor = true;
            chkLabelSheet.CheckedChanged += new System.EventHandler(chkLabelSheet_CheckedChanged);
            // 
            // grpLabelSheet
            // 
            grpLabelSheet.Controls.Add(txtSheetNumber);
            grpLabelSheet.Controls.Add(label3);
            grpLabelSheet.Controls.Add(label2);
            grpLabelSheet.Controls.Add(txtSheetTitle1);
            grpLabelSheet.Controls.Add(label1);
            grpLabelSheet.Controls.Add(cboSubsets);
            grpLabelSheet.Controls.Add(btnLoadSSMPath);
            grpLabelSheet.Controls.Add(txtSSMPath);
            grpLabelSheet.Controls.Add(lblSSMPath);
            grpLabelSheet.Controls.Add(chkLabelSheet);
            grpLabelSheet.Location = new System.Drawing.Point(12, 145);
            grpLabelSheet.Name = "grpLabelSheet";
            grpLabelSheet.Size = new System.Drawing.Size(470, 169);
            grpLabelSheet.TabIndex = 10;
            grpLabelSheet.TabStop = false;
            // 
            // txtSheetNumber
            // 
            txtSheetNumber.Location = new System.Drawing.Point(299, 136);
            txtSheetNumber.Name = "txtSheetNumber";
            txtSheetNumber.Size = new System.Drawing.Size(81, 23);
            txtSheetNumber.TabIndex = 16;
            txtSheetNumber.Text = "1";
            // 
            // label3
            // 
            label3.AutoSize = true;
            label3.Location = new System.Drawing.Point(167, 139);
            label3.Name = "label3";
            label3.Size = new System.Drawing.Size(130, 15);
            label3.TabIndex = 15;
            label3.Text = "Starting Sheet Number:";
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Location = new System.Drawing.Point(40, 112);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(65, 15);
            label2.TabIndex = 14;
            label2.Text = "Sheet Title:";
            // 
            // txtSheetTitle1
            // 
            txtSheetTitle1.Location = new System.Drawing.Point(105, 109);
            txtSheetTitle1.Name = "txtSheetTitle1";
            txtSheetTitle1.Size = new System.Drawing.Size(275, 23);
            txtSheetTitle1.TabIndex = 13;
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(27, 84);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(77, 15);
            label1.TabIndex = 12;
            label1.Text = "Sheet Subset:";
            // 
            // cboSubsets
            // 
            cboSubsets.FormattingEnabled = true;
            cboSubsets.Location = new System.Drawing.Point(105, 81);
            cboSubsets.Name = "cboSubsets";
            cboSubsets.Size = new System.Drawing.Size(275, 23);
            cboSubsets.TabIndex = 11;
            cboSubsets.SelectedIndexChanged += new System.EventHandler(cboSubsets_SelectedIndexChanged);
            // 
            // btnLoadSSMPath
            // 
            btnLoadSSMPath.Location = new System.Drawing.Point(386, 51);
            btnLoadSSMPath.Name = "btnLoadSSMPath";
            btnLoadSSMPath.Size = new System.Drawing.Size(75, 23);
            btnLoadSSMPath.TabIndex = 11;
            btnLoadSSMPath.Text = "Browse...";
            btnLoadSSMPath.UseVisualStyleBackColor = true;
            btnLoadSSMPath.Click += new System.EventHandler(btnLoadSSMPath_Click);
            // 
            // txtSSMPath
            // 
            txtSSMPath.Location = new System.Drawing.Point(105, 52);
            txtSSMPath.Name = "txtSSMPath";
            txtSSMPath.Size = new System.Drawing.Size(275, 23);
            txtSSMPath.TabIndex = 11;
            // 
            // lblSSMPath
            // 
            lblSSMPath.AutoSize = true;
            lblSSMPath.Location = new System.Drawing.Point(7, 55);
            lblSSMPath.Name = "lblSSMPath";
            lblSSMPath.Size = new System.Drawing.Size(98, 15);
            lblSSMPath.TabIndex = 11;
            lblSSMPath.Text = "Sheet Set File:";
            // 
            // btnLoadSummary
            // 
            btnLoadSummary.Location = new System.Drawing.Point(12, 321);
            btnLoadSummary.Name = "btnLoadSummary";
            btnLoadSummary.Size = new System.Drawing.Size(470, 28);
            btnLoadSummary.TabIndex = 17;
            btnLoadSummary.Text = "Load Summary of Pay Items";
            btnLoadSummary.UseVisualStyleBackColor = true;
            btnLoadSummary.Click += new System.EventHandler(btnLoadSummary_Click);
            // 
            // statusStrip1
            // 
            statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { toolStripProgressBar1, toolStripStatusLabel1 });
            statusStrip1.Location = new System.Drawing.Point(0, 359);
            statusStrip1.Name = "statusStrip1";
            statusStrip1.Size = new System.Drawing.Size(494, 22);
            statusStrip1.TabIndex = 18;
            statusStrip1.Text = "statusStrip1";
            // 
            // toolStripProgressBar1
            // 
            toolStripProgressBar1.Name = "toolStripProgressBar1";
            toolStripProgressBar1.Size = new System.Drawing.Size(200, 16);
            // 
            // toolStripStatusLabel1
            // 
            toolStripStatusLabel1.Name = "toolStripStatusLabel1";
            toolStripStatusLabel1.Size = new System.Drawing.Size(39, 17);
            toolStripStatusLabel1.Text = "Status";
            // 
            // MainForm
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(494, 381);
            Controls.Add(statusStrip1);
            Controls.Add(btnLoadSummary);
            Controls.Add(grpLabelSheet);
            Controls.Add(cboLayouts);
            Controls.Add(lblLayouts);
            Controls.Add(cboFinancialNumber);
            Controls.Add(lblfinancial);
            Controls.Add(cboCounty);
            Controls.Add(lblcounty);
            Controls.Add(lbleinputfile);
            Controls.Add(txtinputfile);
            Controls.Add(btnInputBrowse);
            Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
            Name = "MainForm";
            Text = "PELTELIN TRNS*port 2.01.00";
            VisibleChanged += new System.EventHandler(this.MainForm_VisibleChanged);
            grpLabelSheet.ResumeLayout(false);
            grpLabelSheet.PerformLayout();
            statusStrip1.ResumeLayout(false);
            statusStrip1.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Button btnInputBrowse;
        private System.Windows.Forms.TextBox txtinputfile;
        private System.Windows.Forms.Label lbleinputfile;
        private System.Windows.Forms.Label lblcounty;
        private System.Windows.Forms.ComboBox cboCounty;
        private System.Windows.Forms.ComboBox cboFinancialNumber;
        private System.Windows.Forms.Label lblfinancial;
        private System.Windows.Forms.ComboBox cboLayouts;
        private System.Windows.Forms.Label lblLayouts;
        private System.Windows.Forms.CheckBox chkLabelSheet;
        private System.Windows.Forms.GroupBox grpLabelSheet;
        private System.Windows.Forms.TextBox txtSheetNumber;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtSheetTitle1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox cboSubsets;
        private System.Windows.Forms.Button btnLoadSSMPath;
        private System.Windows.Forms.TextBox txtSSMPath;
        private System.Windows.Forms.Label lblSSMPath;
        private System.Windows.Forms.Button btnLoadSummary;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripProgressBar toolStripProgressBar1;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel1;
    }
}
