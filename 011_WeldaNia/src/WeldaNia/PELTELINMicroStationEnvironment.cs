/*
 * Resolves MicroStation-side settings once per process, using release-keyed lookups like the
 * AutoCAD class. Here the environment names are joined with underscores and the paths are derived
 * from the SERVER environment variable. Fields initialize in the order written and later ones read
 * earlier ones, so that order must be kept.
 */
using System;
using Microsoft.Win32;
using System.Windows.Forms;

namespace WeldaNia
{
    public static class PELTELINMicroStationEnvironment
    {
        private static string releaseVersion = Settings.Default.MicrostationReleaseVersion;
        public static string ReleaseVersion { get { return releaseVersion; } }

        private static string progID = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\"+releaseVersion+"\\MicroStation", "ProgID");
        public static string ProgID { get { return progID; } }

        private static string installDirectory = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" +releaseVersion+"\\MicroStation", "DataPath");
        public static string InstallDirectory { get { return installDirectory; } }

        /// <summary>
        /// These value names are fixed text, not built from releaseVersion. Only the key path
        /// follows the configured release.
        /// </summary>
        private static string localDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\"+ Settings.Default.MicrostationReleaseVersion,"PELTELIN2010_LOCAL");
        public static string LocalDirectoryReg {get {return localDirectoryReg ;}}
 
        private static string projectsDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + Settings.Default.MicrostationReleaseVersion, "PELTELIN2010_PROJECTS");
        public static string ProjectsDirectoryReg { get { return projectsDirectoryReg; } }

        private static string serverDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + Settings.Default.MicrostationReleaseVersion, "PELTELIN2010_SERVER");
        public static string ServerDirectoryReg { get { return serverDirectoryReg; } }

        /// <summary>
        /// With a release setting R, the variables read are R_LOCAL, R_PROJECTS and R_SERVER.
        /// </summary>
        private static string localDirectoryEnv  = Environment.GetEnvironmentVariable(releaseVersion+"_LOCAL");
        public static string LocalDirectoryEnv { get { return localDirectoryEnv; } }

        private static string projectsDirectoryEnv = Environment.GetEnvironmentVariable(releaseVersion + "_PROJECTS");
        public static string ProjectsDirectoryEnv { get { return projectsDirectoryEnv; } }

        private static string serverDirectoryEnv = Environment.GetEnvironmentVariable(releaseVersion + "_SERVER");
        public static string ServerDirectoryEnv { get { return serverDirectoryEnv; } }

        /// <summary>
        /// Built from the environment server folder, not the registry. When R_SERVER is unset, the
        /// null concatenates as empty and paths become relative, such as APPS\UTL\.
        /// </summary>
        private static string appsDirectory = serverDirectoryEnv + "APPS\\";
        public static string AppsDirectory { get { return appsDirectory; } }

        private static string appsUtlDirectory = appsDirectory + "UTL\\";
        public static string AppsUtlDirectory { get { return appsUtlDirectory; } }

        private static string projectTemplateDirectory = serverDirectoryEnv + "PROJECT_TEMPLATE\\";
        public static string ProjectTemplateDirectory { get { return projectTemplateDirectory; } }

        /// <summary>
        /// A versioned bin executable, distinct from gsCommandString below, which points at
        /// gs\gswin32c.exe directly.
        /// </summary>
        private static string ghostScriptFilePath = appsUtlDirectory + @"gs\gs8.51\bin\gswin32c.exe";
        public static string GhostScriptFilePath { get { return ghostScriptFilePath; } }

        /// <summary>
        /// LocalUserAppDataPath adds company, product and version folders under local application
        /// data, so this differs from the AutoCAD class's GSTempDirectory.
        /// </summary>
        private static string gsTempDirectory = System.Windows.Forms.Application.LocalUserAppDataPath + "\\PEDDS\\GSTemp\\";
        public static string GSTempDirectory { get { return gsTempDirectory; } }

        /// <summary>
        /// Two folders joined by a semicolon, the separator Ghostscript reads in GS_LIB on Windows,
        /// so both lib and fnt are searched.
        /// </summary>
        private static string gsLibDirectory = appsUtlDirectory + @"gs\lib\" + ";" + appsUtlDirectory + @"gs\fnt\";
        public static string GSLibDirectory { get { return gsLibDirectory; } }

        private static string gsCommandString = appsUtlDirectory + @"gs\gswin32c.exe";
        public static string GSCommandString { get { return gsCommandString; } }

        private static string gsCommandDebug = "\"" + gsCommandString + "\"";
        public static string GSCommandDebug { get { return gsCommandDebug; } }


    }

}
