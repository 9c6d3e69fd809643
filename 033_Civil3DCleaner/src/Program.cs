/*
 * Resets the current user's Civil 3D 2027 setup by removing its local and roaming AppData folders
 * and one registry subtree under HKEY_CURRENT_USER, then reports each outcome in one message box.
 * Main builds the paths and calls DeleteFolder twice and DeleteRegistryKey once. Each helper
 * returns true only after removing a target that existed, and on an exception it shows its own
 * error box and returns false.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Civil3DCleaner
{
    class Program
    {
        /// <summary>
        /// Windows Forms expects a single-threaded apartment on the thread that shows its dialogs.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // Automatically get the user's AppData folder
            string appDataPath = Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)).FullName;

            // Target configurations for Civil 3D 2027
            string localExpress = appDataPath + @"\Local\Autodesk\C3D 2027";
            string roamingSettings = appDataPath + @"\Roaming\Autodesk\C3D 2027";
            // This path is relative to the current user's hive and is later joined with
            // specificRegistryKey.
            string registryLocation = @"Software\Autodesk\AutoCAD\R26.0";
            string specificRegistryKey = @"ACAD-A100:409";

            // Pass friendly names for better error tracking
            bool deletedLocal = DeleteFolder(localExpress, "Local C3D 2027 Folder");
            bool deletedRoaming = DeleteFolder(roamingSettings, "Roaming C3D 2027 Folder");
            bool deletedReg = DeleteRegistryKey(registryLocation, specificRegistryKey);

            // A false result covers both a missing target and a caught error, which the helper has
            // already reported in its own box.
            string resultMessage = "Cleanup Complete:\n" +
                                   "- Local Folder: " + (deletedLocal ? "Existed and was deleted." : "Not found or already deleted.") + "\n" +
                                   "- Roaming Folder: " + (deletedRoaming ? "Existed and was deleted." : "Not found or already deleted.") + "\n" +
                                   "- Registry Key: " + (deletedReg ? "Existed and was deleted." : "Not found or already deleted.");

            string currentVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

            // Displaying the version number dynamically in the Title Bar
            MessageBox.Show(resultMessage, "Civil 3D Cleaner (v" + currentVersion + ")", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private static bool DeleteFolder(string folderpath, string folderName)
        {
            try
            {
                // A missing folder is not treated as an error: nothing is shown and the method
                // returns false.
                if (Directory.Exists(folderpath))
                {
                    DirectoryInfo targetFolder = new DirectoryInfo(folderpath);
                    // The true argument deletes all files and subfolders, so a non-empty folder
                    // does not throw.
                    targetFolder.Delete(true);
                    return true;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error deleting " + folderName + ": " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return false;
        }

        private static bool DeleteRegistryKey(string keylocation, string keyToDelete)
        {
            try
            {
                // Path.Combine only supplies the backslash separator, which registry paths share
                // with file paths.
                string targetPath = Path.Combine(keylocation, keyToDelete);

                // The 64-bit view makes a 32-bit process reach the same key that a 64-bit process
                // would.
                using (RegistryKey hkcu = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64))
                {
                    // OpenSubKey returns null when the key is absent, and that is the existence
                    // test.
                    using (RegistryKey subKey = hkcu.OpenSubKey(targetPath))
                    {
                        if (subKey != null)
                        {
                            // With false for throwOnMissingSubKey, a key that vanished after the
                            // check does not throw.
                            hkcu.DeleteSubKeyTree(targetPath, false);
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Registry Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return false;
        }
    }
}
