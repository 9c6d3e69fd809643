using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using CreateFileGUI;
using Host;
using StandIn;
using Xunit;

namespace CreateFileACad.Tests
{
    public class CreateFileTests
    {
        private static readonly Session session = new Session();

        static CreateFileTests()
        {
            session.Load(typeof(CreateFileACad).Assembly);
        }

        private static FormCreateFile OpenForm()
        {
            session.Run("CreateFileAcad");
            return System.Windows.Forms.Application.OpenForms.OfType<FormCreateFile>().Last();
        }

        private static string Push(FormCreateFile form, string button)
        {
            TextWriter old = CommandLine.Output;
            var printed = new StringWriter();
            CommandLine.Output = printed;
            try
            {
                ((Button)form.Controls[button]).PerformClick();
            }
            finally
            {
                CommandLine.Output = old;
            }
            return printed.ToString();
        }

        [Fact]
        public void CreateOpenCopiesTheSeedOpensItRunsItsCommandsAndRemembersTheChoices()
        {
            string project = Path.Combine(Path.GetTempPath(), "create-file-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(project);
            File.WriteAllText(Path.Combine(project, "PLANRD01.dwg"), "taken");
            FormCreateFile form = OpenForm();
            form.Controls["comboBoxProject"].Text = project;
            ((ComboBox)form.Controls["comboBoxFileGroup"]).SelectedItem = "Plans";

            Assert.Equal(Path.Combine(project, "PLANRD02.dwg"), form.outputFilename);
            Assert.Equal("plotscale set;REGEN", form.textBoxAction.Text);
            string printed = Push(form, "buttonCreateOpen");

            string created = Path.Combine(project, "PLANRD02.dwg");
            Assert.Equal(created, Application.DocumentManager.MdiActiveDocument.Name);
            Assert.Equal(File.ReadAllText(form.seedFilename), File.ReadAllText(created));
            Assert.True(File.GetLastWriteTime(created) > DateTime.Now.AddMinutes(-1));
            // the plot-scale command is skipped, REGEN runs in the new drawing and draws the seed's border
            Assert.DoesNotContain("plotscale", printed, StringComparison.OrdinalIgnoreCase);
            Assert.Contains("Command: REGEN", printed);
            Assert.Contains("line (34,0,0) (34,22,0)", session.Run("LIST", "ALL", ""));
            // one file, one step of the sequence
            Assert.Equal(Path.Combine(project, "PLANRD03.dwg"), form.outputFilename);
            Assert.Equal(project, Properties.Settings.Default.activeProjectList);
            Assert.Equal("Plans", Properties.Settings.Default.activeFileGroup);
            Assert.Equal("Plan Sheet", Properties.Settings.Default.activeFileType);
            form.Close();
        }

        [Fact]
        public void ClearPrefsBlanksTheRememberedChoicesAndCloseCreatesNothing()
        {
            FormCreateFile form = OpenForm();
            form.Controls["comboBoxProject"].Text = "/nowhere/project";
            ((ComboBox)form.Controls["comboBoxCounty"]).SelectedItem = "LEON";
            Push(form, "buttonClose");
            Assert.Equal("LEON", Properties.Settings.Default.activeCounty);
            Assert.False(Directory.Exists("/nowhere/project"));

            session.Run("CreateFileClearPrefs");
            Assert.Equal("", Properties.Settings.Default.activeCounty);
            Assert.Equal("", Properties.Settings.Default.activeProjectList);
        }
    }
}
