using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Xml.Linq;
using BelneVel.Properties;

namespace BelneVel
{
    /// <summary>
    /// Puts the folder and toolbox settings back to their defaults; SettingsDefault.xml records
    /// that it was done once.
    /// </summary>
    public class SettingsUtility
    {
        private const string LoadedFlag = "defaultsLoaded";
        private readonly bool force;

        /// <summary>
        /// With force the defaults are loaded whether or not that was done before.
        /// </summary>
        public SettingsUtility(bool force)
        {
            this.force = force;
        }

        public bool FolderSettingsWasLoaded()
        {
            if (force || !File.Exists(CheckCellFolderPaths.SettingsDefaultLocation))
                return false;
            XElement flag = XDocument.Load(CheckCellFolderPaths.SettingsDefaultLocation).Root?.Element(LoadedFlag);
            return flag != null && flag.Value.ToLower() == "true";
        }

        /// <summary>
        /// The block folders and libraries under the organization folder.
        /// </summary>
        public void LoadFolderSettings()
        {
            Settings.Default.userBrowse = CheckCellFolderPaths.ExpectedBrowsePath;
            Settings.Default.userPanelBlockFolder = CheckCellFolderPaths.ExpectedPanelPath + Path.DirectorySeparatorChar;
            Settings.Default.userPostBlockLib = CheckCellFolderPaths.ExpectedPostPathFile;
            Settings.Default.userCustomGuide = CheckCellFolderPaths.ExpectedGuideSignsPathFile;
            Settings.Default.Save();
        }

        /// <summary>
        /// The label options back to their default values.
        /// </summary>
        public void LoadDefaultToolboxSettings()
        {
            foreach (SettingsProperty property in Settings.Default.Properties)
                if (property.Name.StartsWith("userLabel") || property.Name == "userGroupPanels" || property.Name == "userAddLabelShapes")
                    Settings.Default[property.Name] = System.ComponentModel.TypeDescriptor.GetConverter(property.PropertyType).ConvertFromInvariantString((string)property.DefaultValue);
            Settings.Default.Save();
        }

        public void AddDefaultsLoadedFlag()
        {
            string path = CheckCellFolderPaths.SettingsDefaultLocation;
            if (!File.Exists(path))
                return;
            XDocument doc = XDocument.Load(path);
            doc.Root.SetElementValue(LoadedFlag, "true");
            doc.Save(path);
        }

        /// <summary>
        /// Opens the log with the program the system gives its kind.
        /// </summary>
        public static void OpenLoggerFile(string path)
        {
            if (File.Exists(path))
                Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
            else
                LoggerUtility.Log("Log file not found: " + path);
        }
    }
}
