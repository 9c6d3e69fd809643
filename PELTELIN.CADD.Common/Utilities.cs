using System;
using System.IO;

namespace PELTELIN.CADD.Common
{
    public static class Utilities
    {
        /// <summary>
        /// Returns the value of a key within a given path of the HKEY_LOCAL_MACHINE registry hive,
        /// or "" when the path or value is missing or is neither a string nor a DWord.
        /// </summary>
        internal static string ReadFromLocalMachineRegistry(string regPath, string keyName)
        {
            try
            {
                Microsoft.Win32.RegistryKey readKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regPath);
                switch (readKey.GetValueKind(keyName))
                {
                    case Microsoft.Win32.RegistryValueKind.DWord:
                        return ((Int32)readKey.GetValue(keyName)).ToString();
                    case Microsoft.Win32.RegistryValueKind.String:
                        return (string)readKey.GetValue(keyName);
                }
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Appends a time stamp, the message and the exception's message (if any) to the log file,
        /// creating its folder first when it does not exist.
        /// </summary>
        public static void WriteToLogFile(string logFilePath, string logMessage, Exception e = null)
        {
            FileInfo fileInfo = new FileInfo(logFilePath);
            if (fileInfo.Directory.Exists == false)
            {
                fileInfo.Directory.Create();
            }
            using (var logStreamWriter = new StreamWriter(logFilePath, true))
            {
                logStreamWriter.WriteLine("{0} {1}", DateTime.Now.ToLongTimeString(), DateTime.Now.ToLongDateString());
                logStreamWriter.WriteLine("Message: {0}", logMessage);
                if (e != null)
                {
                    logStreamWriter.WriteLine("Exception: {0}", e.Message);
                }
                logStreamWriter.WriteLine("");
            }
        }
    }
}
