/*
 * Hooks the plugin into AutoCAD: Initialize runs when the assembly loads and creates the SignsApp,
 * while the PeltelinSigns command does the rest of the startup on demand. The command wires
 * settings saving and opens the pay item and AECMerge databases, stopping with a message box if
 * either is unavailable. Only then does it initialize PeltelinSigns, set up logging, show the
 * toolbox and ensure the settings files.
 */
using Autodesk.AutoCAD.Runtime;
using BelneVel.Properties;
using Autodesk.AutoCAD.Windows;

namespace BelneVel
{
    public class ApplicationStartup : IExtensionApplication
    {
        public static DefaultSettings defaultsettings;
        public SignsApp app = null;

        public void Initialize()
        {
            app = new SignsApp();
        }

        public void Terminate()
        {

        }

        [CommandMethod("PeltelinSigns")]
        public void PeltelinSignsEntry()
        {
            LoggerUtility.Log($"ATTEMPTING TO LOAD {Program.EnglishReadablePluginName} ...");

            // Removing before adding keeps exactly one SaveSettings subscription when the command
            // runs more than once.
            Settings.Default.PropertyChanged -= Program.SaveSettings;
            Settings.Default.PropertyChanged += Program.SaveSettings;

            PayItemDBUtility.PID = new PayitemDatabase();
            // The check reads PayItemDBUtility.pid after the assignment above; when it is null,
            // the alert is shown and logged and the command stops.
            if (PayItemDBUtility.pid == null)
            {
                string alert = "Pay item database is undefined. ";
                System.Windows.MessageBox.Show(alert);
                LoggerUtility.Log($"PELTELIN SIGNS ToolboxAssembly Constructor: {alert}");
                return;
            }

            Program.aecdb = PayItemDBUtility.InitializeAECMergeDatabase();
            if (Program.aecdb == null)
            {
                string alert = "Unable to retrieve AECMerge database. ";
                System.Windows.MessageBox.Show(alert);
                LoggerUtility.Log($"PELTELIN SIGNS Command: {alert}");
                return;
            }

            PeltelinSignsStart();
        }

        private void PeltelinSignsStart()
        {
            // A failed initialization ends the command silently, before logging, the toolbox and
            // the settings files are set up.
            if (!PeltelinSigns.Initialize()) return;

            // The logger is set up only after PeltelinSigns.Initialize succeeds, so messages
            // logged before this point go wherever the logger was set up earlier.
            Program.GetAndEnsureCompanyFolder();
            LoggerUtility.Initialize(Program.GetAndEnsureLoggerFolder(), Program.LoggerUtilityFileName);
            LoggerUtility.Log("PELTELIN SIGNS STARTED");

            PeltelinSigns.toolboxPS.Visible = true;

            Program.EnsureDefaultSettingsFile();
            Program.EnsureLabelSettingsFile();
        }
    }

}
