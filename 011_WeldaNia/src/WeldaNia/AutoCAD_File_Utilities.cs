/*
 * Collects files under a project directory by extension, walking every subdirectory depth first
 * and storing each full path in upper case. The sheet set query drops one template path from the
 * .dst results, while the PostScript query returns all .ps hits unchanged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml.XPath;
using System.Xml.Schema;


namespace WeldaNia
{
    public class AutoCAD_File_Utilities
    {
        public static List<string> GetSheetSetFilesList(string projectDirectory)
        {
            List<string> projectSheetSetList = new List<string>();
            // This is built in upper case to match the upper-cased list entries. Those entries are
            // absolute paths, so a relative projectDirectory never matches and the template is
            // then kept.
            string peltelinMasterSheetSetFilePath = Path.Combine(projectDirectory.ToUpper(), "DATA", "PELTELIN MASTER SHEET SET TEMPLATE.DST");

            GetProjectFilesByExtension(projectDirectory, "*.dst", ref projectSheetSetList);

            List<string> removeList = new List<string>();

            // Keeps every .dst except the template. With A.DST, DATA\PELTELIN MASTER SHEET SET
            // TEMPLATE.DST and B.DST, the result is A.DST and B.DST.
            foreach (string sheetSetFile in projectSheetSetList)
            {
                if (sheetSetFile.ToUpper() != peltelinMasterSheetSetFilePath)
                {
                    removeList.Add(sheetSetFile);
                }
            }

            return removeList;

        }

        public static List<string> GetPostscriptFilesList(string projectDirectory)
        {
            List<string> psFileList = new List<string>();
            GetProjectFilesByExtension(projectDirectory, "*.ps", ref psFileList);
            return psFileList;
        }
        /// <summary>
        /// Appends to the caller's list, so every recursion level fills the same list. A
        /// directory's own files come before those of its subdirectories.
        /// </summary>
        private static void GetProjectFilesByExtension(string projectDirectory, string fileFormat, ref List<string> fileList)
        {
            DirectoryInfo fileDirectory = new DirectoryInfo(projectDirectory);
            FileInfo[] files = fileDirectory.GetFiles(fileFormat);

            foreach (FileInfo file in files)
            {
                fileList.Add(file.FullName.ToUpper());
            }

            DirectoryInfo[] subDirectories = fileDirectory.GetDirectories();
            foreach (DirectoryInfo subDirectory in subDirectories)
            {
                GetProjectFilesByExtension(subDirectory.FullName, fileFormat, ref fileList);
            }
        }
    }
}
