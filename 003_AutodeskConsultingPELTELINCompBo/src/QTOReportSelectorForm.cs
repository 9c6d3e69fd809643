using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Dialog of the computation-book report: the workbook template (the templates in the template folder that a
    /// report knows), the pay item source file and the target folder. Generate checks that both exist, remembers them
    /// for the session and writes the workbooks through QTOReportEngine, its progress shown in the bar.
    /// </summary>
    public class QTOReportSelectorForm : Form
    {
        private ComboBox reportComboBox;
        private TextBox sourceFileTextBox;
        private TextBox targetFolderTextBox;
        private Button sourceFileButton;
        private Button targetFolderButton;
        private Button generateButton;
        private Button closeButton;
        private ProgressBar progressBar;

        public QTOReportSelectorForm()
        {
            InitializeComponent();
            LoadReports();
            sourceFileTextBox.Text = AcadCommands.RuntimeSettings.SourceXml ?? string.Empty;
            targetFolderTextBox.Text = AcadCommands.RuntimeSettings.QTOTargetFolder ?? string.Empty;
        }

        private void LoadReports()
        {
            string folder = RuntimeSettings.GetXLSFilePath();
            if (!string.IsNullOrEmpty(folder))
            {
                string[] files = Directory.GetFiles(folder, "*.xls");
                Array.Sort(files);
                foreach (string file in files)
                {
                    string unit = string.Empty;
                    string name = Path.GetFileName(file);
                    if (QTOReportEngine.GetReportClassItem(name, ref unit, string.Empty) != null)
                    {
                        reportComboBox.Items.Add(name);
                    }
                }
            }
            if (reportComboBox.Items.Count > 0)
            {
                reportComboBox.SelectedIndex = 0;
            }
        }

        private void sourceFileButton_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*";
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    sourceFileTextBox.Text = dialog.FileName;
                }
            }
        }

        private void targetFolderButton_Click(object sender, EventArgs e)
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog())
            {
                dialog.SelectedPath = targetFolderTextBox.Text;
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    targetFolderTextBox.Text = dialog.SelectedPath;
                }
            }
        }

        private void generateButton_Click(object sender, EventArgs e)
        {
            if (!File.Exists(sourceFileTextBox.Text))
            {
                MessageBox.Show(this, Resources.CompBooks_FileDoesNotExist_MessageText, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (!Directory.Exists(targetFolderTextBox.Text))
            {
                MessageBox.Show(this, Resources.CompBooks_TargetFolderMissing_MessageText, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            AcadCommands.RuntimeSettings.SourceXml = sourceFileTextBox.Text;
            AcadCommands.RuntimeSettings.QTOTargetFolder = targetFolderTextBox.Text;

            QTOReportEngine engine = new QTOReportEngine();
            engine.ReportFile = reportComboBox.Text;
            engine.SourceFile = sourceFileTextBox.Text;
            engine.TargetFolder = targetFolderTextBox.Text;

            using (BackgroundWorker worker = new BackgroundWorker())
            {
                worker.WorkerReportsProgress = true;
                worker.ProgressChanged += (s, args) => progressBar.Value = args.ProgressPercentage;
                Cursor = Cursors.WaitCursor;
                try
                {
                    engine.GenerateFiles(worker);
                }
                finally
                {
                    Cursor = Cursors.Default;
                }
            }
            DialogResult = DialogResult.OK;
        }

        private void InitializeComponent()
        {
            Label reportLabel = new Label();
            Label sourceFileLabel = new Label();
            Label targetFolderLabel = new Label();
            reportComboBox = new ComboBox();
            sourceFileTextBox = new TextBox();
            targetFolderTextBox = new TextBox();
            sourceFileButton = new Button();
            targetFolderButton = new Button();
            generateButton = new Button();
            closeButton = new Button();
            progressBar = new ProgressBar();
            SuspendLayout();

            reportLabel.Text = "Computation book:";
            reportLabel.SetBounds(12, 15, 120, 13);
            reportComboBox.Name = "reportComboBox";
            reportComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            reportComboBox.SetBounds(138, 12, 330, 21);

            sourceFileLabel.Text = "Pay item file:";
            sourceFileLabel.SetBounds(12, 45, 120, 13);
            sourceFileTextBox.Name = "sourceFileTextBox";
            sourceFileTextBox.SetBounds(138, 42, 300, 20);
            sourceFileButton.Name = "sourceFileButton";
            sourceFileButton.Text = "...";
            sourceFileButton.SetBounds(444, 40, 24, 24);
            sourceFileButton.Click += sourceFileButton_Click;

            targetFolderLabel.Text = "Target folder:";
            targetFolderLabel.SetBounds(12, 75, 120, 13);
            targetFolderTextBox.Name = "targetFolderTextBox";
            targetFolderTextBox.SetBounds(138, 72, 300, 20);
            targetFolderButton.Name = "targetFolderButton";
            targetFolderButton.Text = "...";
            targetFolderButton.SetBounds(444, 70, 24, 24);
            targetFolderButton.Click += targetFolderButton_Click;

            progressBar.Name = "progressBar";
            progressBar.SetBounds(12, 105, 456, 16);

            generateButton.Name = "generateButton";
            generateButton.Text = "Generate";
            generateButton.SetBounds(312, 132, 75, 23);
            generateButton.Click += generateButton_Click;
            closeButton.Name = "closeButton";
            closeButton.Text = Resources.General_Cancel_Button_Text;
            closeButton.DialogResult = DialogResult.Cancel;
            closeButton.SetBounds(393, 132, 75, 23);

            AcceptButton = generateButton;
            CancelButton = closeButton;
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(480, 167);
            Controls.AddRange(new Control[] { reportLabel, reportComboBox, sourceFileLabel, sourceFileTextBox, sourceFileButton,
                                              targetFolderLabel, targetFolderTextBox, targetFolderButton, progressBar,
                                              generateButton, closeButton });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "QTOReportSelectorForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Computation Books";
            ResumeLayout(false);
        }
    }
}
