/*
 * Static source of folder paths, file names and first-run setup for the plugin. Per-user folders
 * sit under the roaming AppData company folder, and each GetAndEnsure method creates its folder
 * when called, so merely reading properties such as GetLogFilePath or SettingsLabelFilePath can
 * create directories. State kit paths are rebuilt on every read from OrganizationUtility's result.
 * The two Ensure methods seed settings files in two steps: they write an embedded template beside
 * the executable if it is absent, then copy it to the user's settings folder without overwriting,
 * so the user's edits survive later runs.
 */
namespace BelneVel
{
    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.EditorInput;
    using Common;
    using Common.AECObjects;
    using BelneVel.Properties;
    using System;
    using System.ComponentModel;
    using System.IO;
    using System.Reflection;
    using System.Security.Cryptography;
    using System.Windows;

    public static class Program
    {
        public static readonly string CompanyFolderName = @"SampleVendor";
        public static readonly string LogsFolderName = @"Logs";
        public static readonly string LoggerUtilityFileName = @"FDOTSIGNSC3D.LOG";
        public static readonly string BlockLogFileName = @"Blocks.Log";

        public static readonly string EnglishReadablePluginName = @"CIVIL 3D PELTELIN SIGNS";

        public static readonly string PIDHiveKeyPath = @"SOFTWARE\VB and VBA Program Settings\PELTELINEntityManager\Database";

        public static readonly string ExpectedPeltelinSignsAppsFolderName = @"PELTELINSigns";

        public static readonly string PeltelinSignsXmlName = @"Peltelin.Signs.xml";

        public static readonly string SettingsFolderName = @"Settings";
        public static readonly string sourceDefaultSettings = @"SettingsDefault.xml";
        public static readonly string xmlDefaultSettings = "BelneVel.XmlTemplates.SettingsDefault.xml";

        public static readonly string sourceLabelSettings = @"SettingsLabel.xml";
        public static readonly string xmlLabelSettings = "BelneVel.XmlTemplates.SettingsLabel.xml";

        /// <summary>
        /// Each read creates the settings folder if needed and yields
        /// &lt;AppData&gt;\SampleVendor\Settings\SettingsDefault.xml.
        /// </summary>
        public static string SettingsDefaultFilePath { get { return Path.Combine(GetAndEnsureSettingsFolder(), sourceDefaultSettings); } }

        public static string SettingsLabelFilePath { get { return Path.Combine(GetAndEnsureSettingsFolder(), sourceLabelSettings); } }

        public static string PeltelinSignsXmlPath { get { return Path.Combine(AppExecutableFolderPath, PeltelinSignsXmlName); } }

        /// <summary>
        /// Shared by all callers and null until some code assigns it, so readers must check it
        /// before use.
        /// </summary>
        public static AECMergeDatabase? aecdb { get; set; } = null;

        /// <summary>
        /// Has the PropertyChangedEventHandler shape so it can be subscribed to a PropertyChanged
        /// event; it ignores the sender and arguments, and every change saves all Settings.Default
        /// values.
        /// </summary>
        public static void SaveSettings(object? sender, PropertyChangedEventArgs e)
        {
            Settings.Default.Save();
        }

        /// <summary>
        /// Not cached: each read checks the environment variable and the registry again, and an
        /// empty result means no organization folder was found.
        /// </summary>
        public static string GetStateKitFolder
        {
            get
            {
                return OrganizationUtility.GetPELTELINOrganization();
            }
        }

        public static string ExpectedStateKitAppsFolder
        {
            get
            {
                // With an empty organization path, Path.Combine drops the empty part and returns
                // just APPS, a path relative to the current directory; the Data-based paths below
                // behave the same way.
                var appsFolder = Path.Combine(OrganizationUtility.GetPELTELINOrganization(), "APPS");

                return appsFolder;
            }
        }

        public static string GetStateKitDataFolder
        {
            get
            {
                return Path.Combine(OrganizationUtility.GetPELTELINOrganization(), "Data");
            }
        }

        public static string GetStateKitBlocksFolder
        {
            get
            {
                // For an organization folder C:\Kit this gives C:\Kit\Data\Blocks.
                return Path.Combine(GetStateKitDataFolder, "Blocks");
            }
        }

        public static string GetStateKitPayItemFolder
        {
            get
            {
                return Path.Combine(GetStateKitDataFolder, "Pay Item Data");
            }
        }

        public static string GetAECMergePathAndFileName
        {
            get
            {
                // Traced through the chain, this is <organization>\Data\Pay Item
                // Data\AECMERGE.XML.
                return Path.Combine(GetStateKitPayItemFolder, @"AECMERGE.XML");
            }
        }

        public static string GetLogFilePath
        {
            get
            {
                // Reading this property creates the Logs folder if it is missing, so it has a side
                // effect on disk.
                return Path.Combine(GetAndEnsureLoggerFolder(), LoggerUtilityFileName);
            }
        }

        public static string BlockLogFilePath
        {
            get
            {
                return Path.Combine(GetAndEnsureLoggerFolder(), BlockLogFileName);
            }
        }

        /// <summary>
        /// Get the path for the folder that the mfg executable lives in.
        /// </summary>
        public static string AppExecutableFolderPath
        {
            get
            {
                return ApplicationFolders.AppExecutable;
            }
        }

        public static string AppDataFolderPath
        {
            get
            {
                // Roaming per-user folder that roots the company, Logs and Settings folders below.
                return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            }
        }

        /// <summary>
        /// Get the path for the company folder, creating it if needed.
        /// </summary>
        public static string GetAndEnsureCompanyFolder()
        {
            string companyPath = Path.Combine(AppDataFolderPath, CompanyFolderName);
            Directory.CreateDirectory(companyPath); // idempotent
            return companyPath;
        }

        /// <summary>
        /// Get the path for the folder that the log files live in, creating it if needed.
        /// </summary>
        public static string GetAndEnsureLoggerFolder()
        {
            // The three-part combine gives <AppData>\SampleVendor\Logs, and CreateDirectory also
            // builds a missing company folder on the way.
            string companyPath = Path.Combine(AppDataFolderPath, CompanyFolderName, LogsFolderName);
            Directory.CreateDirectory(companyPath); // idempotent
            return companyPath;
        }

        /// <summary>
        /// Get the path for the folder that the settings xml files live in.
        /// </summary>
        public static string GetAndEnsureSettingsFolder()
        {
            string companyPath = Path.Combine(AppDataFolderPath, CompanyFolderName, SettingsFolderName);
            Directory.CreateDirectory(companyPath); // idempotent
            return companyPath;
        }

        /// <summary>
        /// Seeds the user's SettingsDefault.xml: the template beside the executable is written from
        /// the embedded resource only when absent, then copied to the settings folder only when no
        /// copy exists there. All errors are caught, so startup goes on even without a settings
        /// file.
        /// </summary>
        public static void EnsureDefaultSettingsFile()
        {
            try
            {
                // The executable-folder copy is the template every user's copy is taken from; an
                // existing one, possibly edited, is reused as it is.
                string sourcePath = Path.Combine(AppExecutableFolderPath, sourceDefaultSettings);

                // 1. Ensure the source settings file exists in the executable folder.
                // This copy will contain stubbed out values the user needs to populate. This should only happen during the first plugin run.
                if (!File.Exists(sourcePath))
                {

                    // If it doesn't exist, create it from the embedded resource.
                    Assembly assembly = Assembly.GetExecutingAssembly();
                    // The name must equal the embedded resource's manifest name; a null stream
                    // leads to the throw below, which the general handler only logs.
                    using (Stream? resourceStream = assembly.GetManifestResourceStream(xmlDefaultSettings))
                    {
                        if (resourceStream == null)
                        {
                            throw new FileNotFoundException($"Embedded resource '{xmlDefaultSettings}' not found.");
                        }

                        // Ensure the file is not read-only before writing
                        FileInfo fileInfo = new FileInfo(sourcePath);
                        // File.Exists was just false, so the read-only flag is cleared only if the
                        // file is now seen; writing with FileMode.Create to a read-only file would
                        // raise UnauthorizedAccessException.
                        if (fileInfo.Exists)
                        {
                            fileInfo.IsReadOnly = false;
                        }

                        // Write the resource stream to the new file.
                        using (FileStream fileStream = new FileStream(sourcePath, FileMode.Create, FileAccess.Write))
                        {
                            // FileMode.Create truncates any existing content, so the file holds
                            // exactly the resource bytes.
                            resourceStream.CopyTo(fileStream);
                        }
                    }
                }

                // 2. Copy to the settings folder only if it doesn't already exist.
                if (!File.Exists(SettingsDefaultFilePath))
                {
                    // The existence check plus overwrite false keeps any edited user copy; if the
                    // file appears in between, File.Copy throws IOException, which the general
                    // catch handles.
                    File.Copy(sourcePath, SettingsDefaultFilePath, false);
                }
            }
            catch (UnauthorizedAccessException uaEx)
            {
                // Reached from either the template write or the copy; the user gets a dialog and
                // startup continues.
                string userMessage = $"Access denied to the path: {AppExecutableFolderPath} " +
                  $"adding {sourceDefaultSettings}. " +
                  "Please check permissions. Program will continue, but label commands may have unexpected behavior.";
                MessageBox.Show(userMessage, "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                // The exception text is added after the dialog, so only the log carries it.
                userMessage += "\n\n" + uaEx.Message;

                LoggerUtility.Log(userMessage);
            }
            catch (Exception exLoad)
            {
                // Any other failure is logged with its message and details but shows no dialog.
                string logmessage = $"Exception - ApplicationStartup.EnsureDefaultSettingsFile: {exLoad.Message}";
                LoggerUtility.Log(logmessage);
                LoggerUtility.LogEx(exLoad);
            }
        }

        /// <summary>
        /// Same two-step seeding as EnsureDefaultSettingsFile, for SettingsLabel.xml, except that
        /// an existing read-only template is not made writable before writing.
        /// </summary>
        public static void EnsureLabelSettingsFile()
        {
            try
            {
                string sourcePath = Path.Combine(AppExecutableFolderPath, sourceLabelSettings);

                // 1. Ensure the source settings file exists in the executable folder.
                // This copy will contain stubbed out values the user needs to populate. This should only happen during the first plugin run.
                if (!File.Exists(sourcePath))
                {

                    // If it doesn't exist, create it from the embedded resource.
                    Assembly assembly = Assembly.GetExecutingAssembly();
                    using (Stream? resourceStream = assembly.GetManifestResourceStream(xmlLabelSettings))
                    {
                        if (resourceStream == null)
                        {
                            throw new FileNotFoundException($"Embedded resource '{xmlLabelSettings}' not found.");
                        }
                        // Write the resource stream to the new file.
                        using (FileStream fileStream = new FileStream(sourcePath, FileMode.Create, FileAccess.Write))
                        {
                            resourceStream.CopyTo(fileStream);
                        }
                    }
                }

                // 2. Copy to the settings folder only if it doesn't already exist.
                if (!File.Exists(SettingsLabelFilePath))
                {
                    // No overwrite, so the user's label settings stay as edited across runs.
                    File.Copy(sourcePath, SettingsLabelFilePath, false);
                }
            }
            catch (UnauthorizedAccessException uaEx)
            {
                string userMessage = $"Access denied to the path: {AppExecutableFolderPath} " +
                  $"adding {sourceLabelSettings}. " +
                  "Please check permissions. Program will continue, but label commands may have unexpected behavior.";
                MessageBox.Show(userMessage, "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                userMessage += "\n\n" + uaEx.Message;

                LoggerUtility.Log(userMessage);
            }
            catch (Exception exLoad)
            {
                string logmessage = $"Exception - ApplicationStartup.EnsureLabelSettingsFile: {exLoad.Message}";
                LoggerUtility.Log(logmessage);
                LoggerUtility.LogEx(exLoad);
            }
        }
    }
}
