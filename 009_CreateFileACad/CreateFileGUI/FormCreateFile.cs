using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

namespace CreateFileGUI
{
    /// <summary>
    /// Picks a project folder, discipline, file group, file type and county, and builds the new
    /// file's name: the type's prefix, a two-digit sequence number and the seed's extension, in
    /// the project folder. The file types come from FileTypes.xml beside this assembly. Both
    /// buttons raise CreateFileButtonPushed; the caller reads the choices from the form.
    /// </summary>
    public class FormCreateFile : Form
    {
        public static event EventHandler<CustomEventArgs> CreateFileButtonPushed;

        public string buttonTypePushed = "";
        public string outputFilename = "";
        public string seedFilename = "";
        public TextBox textBoxAction = new TextBox { Name = "textBoxAction" };

        private readonly ComboBox comboBoxProject = new ComboBox { Name = "comboBoxProject" };
        private readonly ComboBox comboBoxDiscipline = new ComboBox { Name = "comboBoxDiscipline", DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly ComboBox comboBoxFileGroup = new ComboBox { Name = "comboBoxFileGroup", DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly ComboBox comboBoxCounty = new ComboBox { Name = "comboBoxCounty", DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly DataGridView dataGridViewFileType = new DataGridView
        {
            Name = "dataGridViewFileType", ReadOnly = true, AllowUserToAddRows = false, MultiSelect = false,
            SelectionMode = DataGridViewSelectionMode.FullRowSelect, RowHeadersVisible = false
        };
        private readonly NumericUpDown numericUpDownSequence = new NumericUpDown { Name = "numericUpDownSequence", Minimum = 1, Maximum = 99 };
        private readonly TextBox textBoxOutputFile = new TextBox { Name = "textBoxOutputFile", ReadOnly = true };
        private readonly Button buttonCreateOpen = new Button { Name = "buttonCreateOpen", Text = "Create && Open" };
        private readonly Button buttonClose = new Button { Name = "buttonClose", Text = "Close" };

        private readonly string fileTypesFolder;
        private readonly List<XElement> fileTypes;
        private readonly string activeFileType;

        public FormCreateFile(CaddPlatform caddPlatform, string activeProjectList, string activeDiscipline, string activeFileGroup,
            string activeFileType, string projectCounty, string currentFilename)
        {
            Text = "Create File - " + caddPlatform;
            ClientSize = new Size(520, 420);
            fileTypesFolder = Path.GetDirectoryName(typeof(FormCreateFile).Assembly.Location);
            XElement data = XElement.Load(Path.Combine(fileTypesFolder, "FileTypes.xml"));
            fileTypes = data.Elements("FileType").ToList();
            this.activeFileType = activeFileType;

            dataGridViewFileType.Columns.Add("FileType", "File Type");
            dataGridViewFileType.Columns.Add("Prefix", "Prefix");
            dataGridViewFileType.Columns.Add("Seed", "Seed");
            AddRow("Project folder", comboBoxProject, 10);
            AddRow("Discipline", comboBoxDiscipline, 40);
            AddRow("File group", comboBoxFileGroup, 70);
            dataGridViewFileType.SetBounds(10, 100, 500, 130);
            Controls.Add(dataGridViewFileType);
            AddRow("County", comboBoxCounty, 240);
            AddRow("Sequence", numericUpDownSequence, 270);
            AddRow("New file", textBoxOutputFile, 300);
            AddRow("Commands", textBoxAction, 330);
            buttonCreateOpen.SetBounds(300, 380, 100, 28);
            buttonClose.SetBounds(410, 380, 100, 28);
            Controls.Add(buttonCreateOpen);
            Controls.Add(buttonClose);

            // The current drawing's folder is offered first when no project was remembered.
            string[] projects = activeProjectList.Split('|').Where(p => p.Trim() != "").ToArray();
            if (projects.Length == 0 && Path.IsPathRooted(currentFilename)) projects = new[] { Path.GetDirectoryName(currentFilename) };
            comboBoxProject.Items.AddRange(projects);
            if (projects.Length > 0) comboBoxProject.SelectedIndex = 0;
            comboBoxDiscipline.Items.AddRange(fileTypes.Select(t => (string)t.Attribute("Discipline")).Distinct().ToArray());
            comboBoxCounty.Items.AddRange(data.Elements("County").Select(c => c.Value).ToArray());
            comboBoxCounty.SelectedItem = projectCounty;

            comboBoxProject.TextChanged += (s, e) => UpdateSequenceNumber();
            comboBoxDiscipline.SelectedIndexChanged += (s, e) => FillFileGroups(null);
            comboBoxFileGroup.SelectedIndexChanged += (s, e) => FillFileTypes(null);
            dataGridViewFileType.SelectionChanged += (s, e) => FileTypeChanged();
            numericUpDownSequence.ValueChanged += (s, e) => UpdateOutputFilename();
            buttonCreateOpen.Click += (s, e) => Push("createopen");
            buttonClose.Click += (s, e) => { Push("close"); Close(); };

            comboBoxDiscipline.SelectedItem = activeDiscipline;
            if (comboBoxDiscipline.SelectedIndex < 0 && comboBoxDiscipline.Items.Count > 0) comboBoxDiscipline.SelectedIndex = 0;
            FillFileGroups(activeFileGroup);
        }

        /// <summary>
        /// Moves to the next sequence number, so the next file made from this form gets a new name.
        /// </summary>
        public void IncrementSequenceNumber()
        {
            if (numericUpDownSequence.Value < numericUpDownSequence.Maximum) numericUpDownSequence.Value++;
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            FillFileTypes(activeFileType);
        }

        private void AddRow(string label, Control control, int top)
        {
            Controls.Add(new Label { Text = label, Left = 10, Top = top + 3, Width = 100 });
            control.SetBounds(115, top, 395, 24);
            Controls.Add(control);
        }

        private void FillFileGroups(string fileGroup)
        {
            comboBoxFileGroup.Items.Clear();
            comboBoxFileGroup.Items.AddRange(TypesOf(comboBoxDiscipline.Text, null).Select(t => (string)t.Attribute("Group")).Distinct().ToArray());
            comboBoxFileGroup.SelectedItem = fileGroup;
            if (comboBoxFileGroup.SelectedIndex < 0 && comboBoxFileGroup.Items.Count > 0) comboBoxFileGroup.SelectedIndex = 0;
        }

        private void FillFileTypes(string fileType)
        {
            dataGridViewFileType.Rows.Clear();
            foreach (XElement type in TypesOf(comboBoxDiscipline.Text, comboBoxFileGroup.Text))
                dataGridViewFileType.Rows.Add((string)type.Attribute("Name"), (string)type.Attribute("Prefix"), (string)type.Attribute("Seed"));
            DataGridViewRow row = dataGridViewFileType.Rows.Cast<DataGridViewRow>().FirstOrDefault(r => (string)r.Cells[0].Value == fileType)
                                  ?? dataGridViewFileType.Rows.Cast<DataGridViewRow>().FirstOrDefault();
            if (row != null && dataGridViewFileType.IsHandleCreated) dataGridViewFileType.CurrentCell = row.Cells[0];
            FileTypeChanged();
        }

        private IEnumerable<XElement> TypesOf(string discipline, string fileGroup) =>
            fileTypes.Where(t => (string)t.Attribute("Discipline") == discipline && (fileGroup == null || (string)t.Attribute("Group") == fileGroup));

        private void FileTypeChanged()
        {
            DataGridViewRow row = dataGridViewFileType.CurrentRow;
            XElement type = row == null ? null : TypesOf(comboBoxDiscipline.Text, comboBoxFileGroup.Text).FirstOrDefault(t => (string)t.Attribute("Name") == (string)row.Cells[0].Value);
            seedFilename = type == null ? "" : Path.Combine(fileTypesFolder, (string)type.Attribute("Seed"));
            textBoxAction.Text = type == null ? "" : (string)type.Attribute("Action");
            UpdateSequenceNumber();
        }

        /// <summary>
        /// Starts the sequence at the first number whose file does not exist yet in the project folder.
        /// </summary>
        private void UpdateSequenceNumber()
        {
            int number = 1;
            while (number < numericUpDownSequence.Maximum && File.Exists(OutputFilename(number))) number++;
            if (numericUpDownSequence.Value == number) UpdateOutputFilename();
            else numericUpDownSequence.Value = number;
        }

        private void UpdateOutputFilename()
        {
            outputFilename = OutputFilename((int)numericUpDownSequence.Value);
            textBoxOutputFile.Text = outputFilename;
            buttonCreateOpen.Enabled = outputFilename != "";
        }

        private string OutputFilename(int number)
        {
            DataGridViewRow row = dataGridViewFileType.CurrentRow;
            if (row == null || seedFilename == "" || comboBoxProject.Text.Trim() == "") return "";
            return Path.Combine(comboBoxProject.Text.Trim(), (string)row.Cells[1].Value + number.ToString("00") + Path.GetExtension(seedFilename));
        }

        private void Push(string buttonType)
        {
            // A typed project folder joins the list, so the caller remembers it.
            string project = comboBoxProject.Text.Trim();
            if (project != "" && !comboBoxProject.Items.Contains(project)) comboBoxProject.Items.Insert(0, project);
            buttonTypePushed = buttonType;
            CreateFileButtonPushed?.Invoke(this, new CustomEventArgs());
        }
    }
}
