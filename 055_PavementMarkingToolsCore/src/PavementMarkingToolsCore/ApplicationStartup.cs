/*
 * Acts as the AutoCAD extension entry point. Initialize runs once when the assembly loads: it
 * prepares the company and logger folders, starts logging, creates the FDOTPMT instance and loads
 * settings. The command methods then log and open the main form, optionally with a preselected pay
 * item.
 */
namespace PavementMarkingToolsCore

{
    using Autodesk.AutoCAD.Runtime;
    using PavementMarkingToolsCore.Properties;

    public class ApplicationStartup : IExtensionApplication

    {

        public void Initialize()

        {

            Program.GetAndEnsureCompanyFolder();

            LoggerUtility.Initialize(Program.GetAndEnsureLoggerFolder(), Program.LoggerUtilityFileName);

            Program.fdotpmt = new FDOTPMT();

            Program.InitSettings();

        }

        public void Terminate()

        {
        }



        [CommandMethod("PavementMarkingTool")]

        public void LoadMainPavementMarkingTool()

        {

            LoggerUtility.Log("PELTELIN PAVEMENT MARKING TOOL STARTED");

            // Removing the handler before adding it means repeated runs of the command leave
            // exactly one SaveSettings subscription, so settings are not saved several times per
            // change.
            Settings.Default.PropertyChanged -= Program.SaveSettings;

            Settings.Default.PropertyChanged += Program.SaveSettings;

            FormLoader.MainUserForm(null, false);

        }

        /// <summary>
        /// Has no CommandMethod attribute, so it is only reachable from code. It follows the same
        /// steps as the command above but passes a pay item to the form.
        /// </summary>
        public void LoadMainPavementMarkingToolWithPayItem(string payitem)

        {

            LoggerUtility.Log("PELTELIN PAVEMENT MARKING TOOL WITH PAYITEM STARTED");

            Settings.Default.PropertyChanged -= Program.SaveSettings;

            Settings.Default.PropertyChanged += Program.SaveSettings;

            FormLoader.MainUserForm(payitem, false);

        }

        [CommandMethod("TestOpenPBG")]

        public void TestOpenPBG()

        {
            return;
        }
    }

}
