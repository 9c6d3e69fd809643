namespace PELTELIN.CADD.Common
{
    /// <summary>
    /// Folders of the PELTELIN 2027 Civil 3D installation, read once from
    /// HKEY_LOCAL_MACHINE\SOFTWARE\PELTELIN\PELTELIN2027.C3D. A missing key or value reads as "".
    /// </summary>
    public static class PELTELIN2027C3DEnvironment
    {
        private static readonly string releaseVersion = "PELTELIN2027.C3D";

        private static readonly string localDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion, releaseVersion + ".LOCAL");
        public static string LocalDirectoryReg { get { return localDirectoryReg; } }

        private static readonly string projectsDirectoryReg = Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\" + releaseVersion, releaseVersion + ".PROJECTS");
        public static string ProjectsDirectoryReg { get { return projectsDirectoryReg; } }
    }
}
