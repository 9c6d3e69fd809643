/*
 * Resolves the AutoCAD-side install settings once, when the class is first touched. Names derive
 * from the configured release version, folders come from the local machine registry and the
 * environment, and a chain of paths is built from the registry's local directory. Static readonly
 * initializers run in the order written, and later paths read earlier fields, so a declaration
 * moved above one it depends on would see null, which concatenation treats as empty. If any
 * initializer throws, every access to the class fails with TypeInitializationException.
 * ShowTabsRegistryPath alone is computed on each read.
 */
using System;
using Microsoft.Win32;
using System.Windows.Forms;

namespace WeldaNia
{
    public static class PELTELINAutoCADEnvironment
    {
        /// <summary>
        /// With the setting PELTELIN2019 this yields PELTELIN2019.C3D, which keys the lookups
        /// below. The two profile names drop the dot, giving PELTELIN2019C3D and PELTELIN2019Acad.
        /// </summary>
        private static readonly string releaseVersion = Settings.Default.AutoCADReleaseVersion + ".C3D";
        public static string ReleaseVersion { get { return releaseVersion; } }

        private static readonly string civil3DProfileName = Settings.Default.AutoCADReleaseVersion + "C3D";
        public static string Civil3DProfileName { get { return civil3DProfileName; } }

        private static readonly string autoCADProfileName = Settings.Default.AutoCADReleaseVersion + "Acad";
        public static string AutoCADProfileName {  get { return autoCADProfileName; } }

        private static readonly string plotFileExtension = ".PDF";
        public static string PlotFileExtension { get { return plotFileExtension; } }

        private static readonly string plotDeviceName = "FDOTPDF.pc3";
        public static string PlotDeviceName { get { return plotDeviceName; } }

        private static readonly string mediaName = "ANSI_B_(11.00_x_17.00_Inches)";
        public static string MediaName { get { return mediaName; } }

        /// <summary>
        /// Keys sit under SOFTWARE\PELTELIN\&lt;release&gt;, for example
        /// SOFTWARE\PELTELIN\PELTELIN2019.C3D. The folder value names append .LOCAL, .PROJECTS or
        /// .SERVER to the release.
        /// </summary>
        private static readonly string caddPlatform = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion, "CADDPlatform");
        public static string CADDPlatform { get { return caddPlatform; } }


        private static readonly string installationDirectory = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion + "\\AutoCAD", "DataPath");
        public static string InstallationDirectory { get { return installationDirectory; } }

        private static readonly string progID = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion + "\\AutoCAD", "ProgID");
        public static string ProgID { get { return progID; } }

        private static readonly string localDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion, releaseVersion + ".LOCAL");
        public static string LocalDirectoryReg { get { return localDirectoryReg; } }

        private static readonly string projectsDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion, releaseVersion + ".PROJECTS");
        public static string ProjectsDirectoryReg { get { return projectsDirectoryReg; } }

        private static readonly string serverDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion, releaseVersion + ".SERVER");
        public static string ServerDirectoryReg { get { return serverDirectoryReg; } }

        /// <summary>
        /// The same three names are read from environment variables and kept apart from the
        /// registry values. Only the registry local directory feeds the derived paths.
        /// </summary>
        private static readonly string localDirectoryEnv = Environment.GetEnvironmentVariable(releaseVersion +  ".LOCAL");
        public static string LocalDirectoryEnv { get { return localDirectoryEnv; } }

        private static readonly string projectsDirectoryEnv = Environment.GetEnvironmentVariable(releaseVersion +  ".PROJECTS");
        public static string ProjectsDirectoryEnv { get { return projectsDirectoryEnv; } }

        private static readonly string serverDirectoryEnv = Environment.GetEnvironmentVariable(releaseVersion +  ".SERVER");
        public static string ServerDirectoryEnv { get { return serverDirectoryEnv; } }

        /// <summary>
        /// This is plain concatenation, so the registry value must end in a backslash. A value
        /// ending in \Local\ gives \Local\APPS\, but one without the backslash gives \LocalAPPS\.
        /// </summary>
        private static readonly string appsDirectory = localDirectoryReg + "APPS\\";
        public static string AppsDirectory { get { return appsDirectory; } }

        private static readonly string appsUtlDirectory = appsDirectory + "UTL\\";
        public static string AppsUtlDirectory { get { return appsUtlDirectory; } }

        private static readonly string dataDirectory = localDirectoryReg + "Data\\";
        public static string DataDirectory { get { return dataDirectory; } }

        private static readonly string templatesDirectory = dataDirectory + "templates\\";
        public static string TemplatesDirectory { get { return templatesDirectory; } }

        private static readonly string projectTemplateDirectory = localDirectoryReg + "PELTELIN Project Template\\";
        public static string ProjectTemplateDirectory { get { return projectTemplateDirectory; } }

        private static readonly string supportDirectory = localDirectoryReg + "Support\\";
        public static string SupportDirectory { get { return supportDirectory; } }

        private static readonly string plotDirectory = supportDirectory + "Plot\\";
        public static string PlotDirectory { get { return plotDirectory; } }

        private static readonly string profilesDirectory = supportDirectory + "Profiles\\";
        public static string ProfilesDirectory { get { return profilesDirectory; } }

        private static readonly string tempDirectory = localDirectoryReg + "Temp\\";
        public static string TempDirectory { get { return tempDirectory; } }

        /// <summary>
        /// The chain runs local\APPS\UTL\gs\, then lib\ for GS_LIB and gswin32c.exe for the console
        /// Ghostscript that GSUtilities launches.
        /// </summary>
        private static readonly string gsRootDirectory = appsUtlDirectory + "gs\\";
        public static string GSRootDirectory { get { return gsRootDirectory; } }

        private static readonly string gsLibDirectory = gsRootDirectory + "lib\\";
        public static string GSLibDirectory { get { return gsLibDirectory; } }

        private static readonly string gsCommandString = gsRootDirectory + "gswin32c.exe";
        public static string GSCommandString { get { return gsCommandString; } }

        /// <summary>
        /// The quotes keep a path with spaces intact when it is written into a batch line.
        /// </summary>
        private static readonly string gsCommandDebug = "\"" + gsCommandString + "\"";
        public static string GSCommandDebug { get { return gsCommandDebug; } }

        /// <summary>
        /// A per-user folder under local application data that does not depend on the registry. All
        /// conversions share it, and CreateProjectPDF empties it after each merge.
        /// </summary>
        private static readonly string gsTempDirectory = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\PEDDS\\GSTemp\\";
        public static string GSTempDirectory { get { return gsTempDirectory; } }

        private static readonly string showTabsRegistryPath = "";
        /// <summary>
        /// Picks the per-release HKCU key from settings and appends the C3D profile's drawing
        /// window subkey. For PELTELIN2019 this is the AutoCAD_HKCU_2019 value plus
        /// \Profiles\PELTELIN2019C3D\Drawing Window. Any other release returns the empty
        /// showTabsRegistryPath.
        /// </summary>
        public static string ShowTabsRegistryPath
        {
           get
            {
                switch (Settings.Default.AutoCADReleaseVersion)
                {
                    case "PELTELIN2016":
                        return (Settings.Default.AutoCAD_HKCU_2016 + @"\Profiles\" + civil3DProfileName + @"\Drawing Window");
                        
                    case "PELTELIN2017":
                        return (Settings.Default.AutoCAD_HKCU_2017 + @"\Profiles\" + civil3DProfileName + @"\Drawing Window");

                    case "PELTELIN2018":
                        return (Settings.Default.AutoCAD_HKCU_2018 + @"\Profiles\" + civil3DProfileName + @"\Drawing Window");

                    case "PELTELIN2019":
                        return (Settings.Default.AutoCAD_HKCU_2019 + @"\Profiles\" + civil3DProfileName + @"\Drawing Window");

                    default:
                        return showTabsRegistryPath;
                }
                
            }
        }


    }
}
