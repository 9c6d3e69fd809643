/*
 * Captures a snapshot of user, machine, OS and runtime details from Environment when an instance
 * is created, and exposes them as read-only properties. WriteSystemInfoToConsole instead reads
 * Environment at call time and prints a longer report to the console, including every environment
 * variable.
 */
using System;
using System.Linq;

/*
 * BRIRINIX-Electronic-Delivery-Common-Library.SystemInfoUtilities class for System Info
 */
namespace WeldaNia
{
    /// <summary>
    /// Each field is read once during construction, so a property keeps returning that value even
    /// if, for example, the current directory changes later.
    /// </summary>
    public class SystemInfoUtilities
    {
        private String userDomainName = Environment.UserDomainName;
        private String userName = Environment.UserName;
        private String machineName = Environment.MachineName;
        /// <summary>
        /// IntPtr.Size is the pointer size of the running process, 4 in a 32-bit process, so a
        /// 32-bit process on 64-bit Windows reports 32-bit here.
        /// </summary>
        private String systemType = (IntPtr.Size == 4) ? "32-bit Operating System" : "64-bit Operating System";
        /// <summary>
        /// WorkingSet is the amount of physical memory, in bytes, mapped to this process, not the
        /// machine's installed memory.
        /// </summary>
        private Int64 physicalMemory = Environment.WorkingSet;
        private Int32 processorCount = Environment.ProcessorCount;
        private String systemDirectory = Environment.SystemDirectory;
        private String workingDirectory = Environment.CurrentDirectory;
        private String osPlatform = Environment.OSVersion.Platform.ToString();
        private String osServicePack = Environment.OSVersion.ServicePack.ToString();
        private String osVersion = Environment.OSVersion.Version.ToString();
        private String osVersionStr = Environment.OSVersion.VersionString.ToString();
        /// <summary>
        /// These come from Environment.Version, the version of the runtime executing this code.
        /// MajorRevision and MinorRevision are the high and low 16 bits of Revision.
        /// </summary>
        private Int32 clrBuildNum = Environment.Version.Build;
        private Int32 clrMajorVersionNum = Environment.Version.Major;
        private Int32 clrMinorVersionNum = Environment.Version.Minor;
        private Int32 clrRevisionNum = Environment.Version.Revision;
        private Int32 clrMajorRevisionNum = Environment.Version.MajorRevision;
        private Int32 clrMinorRevisionNum = Environment.Version.MinorRevision;
        public String MachineName
        {
            get { return machineName; }
        }
        public String SystemType
        {
            get { return systemType; }
        }
        public Int64 PhysicalMemory
        {
            get { return physicalMemory; }
        }
        public Int32 ProcessorCount
        {
            get { return processorCount; }
        }
        public String SystemDirectory
        {
            get { return systemDirectory; }
        }
        public String WorkingDirectory
        {
            get { return workingDirectory; }
        }
        public String OsPlatform
        {
            get { return osPlatform; }
        }
        public String OsServicePack
        {
            get { return osServicePack; }
        }
        public String OsVersion
        {
            get { return osVersion; }
        }
        public String OsVersionStr
        {
            get { return osVersionStr; }
        }
        public Int32 ClrBuildNum
        {
            get { return clrBuildNum; }
        }
        public Int32 ClrMajorVersionNum
        {
            get { return clrMajorVersionNum; }
        }
        public Int32 ClrMajorRevisionNum
        {
            get { return clrMajorRevisionNum; }
        }
        public Int32 ClrMinorVersionNum
        {
            get { return clrMinorVersionNum; }
        }
        public Int32 ClrMinorRevisionNum
        {
            get { return clrMinorRevisionNum; }
        }
        public Int32 ClrRevisionNum
        {
            get { return clrRevisionNum; }
        }
        public String UserDomainName
        {
            get { return userDomainName; }
        }
        public String UserName
        {
            get { return userName; }
        }

        /// <summary>
        /// Uses none of the fields above; each value is queried at call time and only written to
        /// the console.
        /// </summary>
        public void WriteSystemInfoToConsole()
        {
            string newLine = Environment.NewLine;
            Console.WriteLine();
            Console.WriteLine("-- Environment members --");

            // Invoke each property and display its value.
            Console.WriteLine("CommandLine: {0}", Environment.CommandLine);

            string[] args = Environment.GetCommandLineArgs();
            Console.WriteLine("GetCommandLineArgs: {0}", String.Join(", ", args));

            Console.WriteLine("CurrentDirectory: {0}", Environment.CurrentDirectory);
            Console.WriteLine("ExitCode: {0}", Environment.ExitCode);
            Console.WriteLine("HasShutdownStarted: {0}", Environment.HasShutdownStarted);
            Console.WriteLine("MachineName: {0}", Environment.MachineName);
            // Prints the separator three times so that its effect shows as line breaks in the
            // output.
            Console.WriteLine("NewLine: {0}  first line{0}  second line{0}  third line", Environment.NewLine);
            Console.WriteLine("OSVersion: {0}", Environment.OSVersion.ToString());
            // The trace includes this method's own call.
            Console.WriteLine("StackTrace: '{0}'", Environment.StackTrace);
            Console.WriteLine("SystemDirectory: {0}", Environment.SystemDirectory);
            Console.WriteLine("TickCount: {0}", Environment.TickCount);
            Console.WriteLine("UserDomainName: {0}", Environment.UserDomainName);
            Console.WriteLine("UserInteractive: {0}", Environment.UserInteractive);
            Console.WriteLine("UserName: {0}", Environment.UserName);
            Console.WriteLine("Version: {0}", Environment.Version.ToString());
            Console.WriteLine("WorkingSet: {0}", Environment.WorkingSet);

            // Invoke each method and display the returned value.
            String str = Environment.ExpandEnvironmentVariables(
                                "My system drive is %SystemDrive% " +
                                "and my system root is %SystemRoot%");
            // %SystemDrive% and %SystemRoot% are replaced by their values, and a variable that is
            // not set stays as written.
            Console.WriteLine(
                "ExpandEnvironmentVariables: {0}  {1}", newLine, str);

            Console.WriteLine(
                "GetEnvironmentVariable: {0}" +
                "  My temporary directory is {1}.", newLine,
                Environment.GetEnvironmentVariable("TEMP"));

            Console.WriteLine("GetEnvironmentVariables: ");
            // Lists every environment variable of the process with its value, in the dictionary's
            // enumeration order.
            foreach (System.Collections.DictionaryEntry de in
                     Environment.GetEnvironmentVariables())
            {
                Console.WriteLine("  {0} = {1}", de.Key, de.Value);
            }

            string folder = Environment.GetFolderPath(
                                Environment.SpecialFolder.System);
            Console.WriteLine("GetFolderPath: {0}", folder);


            // Logical drive roots such as C:\, joined into one line.
            string[] drives = Environment.GetLogicalDrives();
            Console.WriteLine("GetLogicalDrives: {0}",
                String.Join(", ", drives));
        }
    }
}
