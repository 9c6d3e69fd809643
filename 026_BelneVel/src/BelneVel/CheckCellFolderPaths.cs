using System;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Collections.Generic;
using System.Linq;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;

namespace BelneVel
{
    /// <summary>
    /// Checks folder paths and settings for components like panels, guides, and posts.
    /// </summary>
    public static class CheckCellFolderPaths
    {
        /// <summary>
        /// Gets the default location of the settings file based on the executable folder.
        /// </summary>
        public static string SettingsDefaultLocation
        {
            // The settings file is looked for next to the executable.
            get { return Path.Combine(Program.AppExecutableFolderPath, Program.sourceDefaultSettings); }
        }

        /// <summary>
        /// Gets the expected path where the application would reside.
        /// </summary>
        public static string ExpectedBrowsePath
        {
            // The following expected paths are all built under the organization folder returned by
            // GetPELTELINOrganization.
            get { return Path.Combine(OrganizationUtility.GetPELTELINOrganization(), "APPS", "PeltelinSigns"); }
        }

        /// <summary>
        /// Gets the expected panel path.
        /// </summary>
        public static string ExpectedPanelPath
        {
            get { return Path.Combine(OrganizationUtility.GetPELTELINOrganization(),
                "Data", "Blocks"); }
        }

        /// <summary>
        /// The full expected path of PavementMarkings.dwg
        /// </summary>
        public static string ExpectedPostPathFile
        {
            // The post library default sits in the panel block folder.
            get { return Path.Combine(ExpectedPanelPath, "PavementMarkings.dwg"); }
        }

        /// <summary>
        /// Gets the expected guide signs path file.
        /// </summary>
        public static string ExpectedGuideSignsPathFile
        {
            get { return Path.Combine(ExpectedPanelPath, "mutcd.dwg"); }
        }

        /// <summary>
        /// Gets the value indicating whether cell paths should be updated, defaulting to true.
        /// </summary>
        public static bool GetUpdateCellPathsValue
        {
            // Returns true when the file is missing, cannot be read, has no root or has no
            // updateCellPaths element; otherwise true only when the value is "true", ignoring
            // case.
            get
            {           
                if (!File.Exists(SettingsDefaultLocation))
                    return true;

                try
                {
                    XDocument xDoc = XDocument.Load(SettingsDefaultLocation);
                    if (xDoc == null) return true;

                    XElement xRoot = xDoc.Root;
                    if (xRoot == null) return true;

                    if (xRoot.Element(XName.Get("updateCellPaths")) != null)
                        return xRoot.Element(XName.Get("updateCellPaths")).Value.ToLower() == "true";
                }
                catch(System.Exception ex)
                {
                    LoggerUtility.LogEx(ex);
                }
                return true;
            }
        }

        /// <summary>
        /// Saves the value indicating whether cell paths should be updated.
        /// </summary>
        public static void SaveUpdateCellPathsValue()
        {
            if (!File.Exists(SettingsDefaultLocation))
                return;

            try
            {
                XDocument xDoc = XDocument.Load(SettingsDefaultLocation);
                if (xDoc == null) return;

                XElement xRoot = xDoc.Root;
                if (xRoot == null) return;

                // Only rewrites an element that already exists; the element is never added, so
                // without it the setting is not saved.
                if (xRoot.Element(XName.Get("updateCellPaths")) != null)
                {
                    xRoot.SetElementValue(XName.Get("updateCellPaths"), Properties.Settings.Default.updateCellPaths.ToString());

                    xDoc.Save(SettingsDefaultLocation);
                }
            }
            catch(System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Checks if the custom guide path is the default one.
        /// </summary>
        public static bool IsCustomGuidePathDefault
        {
            // Ignores case and surrounding spaces only; the same path written with other
            // separators or a trailing slash does not match.
            get { return Properties.Settings.Default.userCustomGuide.Trim().ToLower().Equals(ExpectedGuideSignsPathFile.Trim().ToLower()); }
        }

        /// <summary>
        /// Checks if the post block path is the default one.
        /// </summary>
        public static bool IsPostBlockPathDefault
        {
            get { return Properties.Settings.Default.userPostBlockLib.Trim().ToLower().Equals(ExpectedPostPathFile.Trim().ToLower()); }
        }

        /// <summary>
        /// Checks if the panel block path is the default one.
        /// </summary>
        public static bool IsPanelBlockPathDefault
        {
            get { return Properties.Settings.Default.userPanelBlockFolder.Trim().ToLower().Equals(ExpectedPanelPath.Trim().ToLower()); }
        }

        /// <summary>
        /// Retrieves all block names from the post block library.
        /// </summary>
        /// <param name="result">The list of block names.</param>
        /// <returns>True if successful, otherwise false.</returns>
        private static bool GetAllBlockNamesFromLibrary(out List<string> result)
        {
            // The list is always set, and is left empty whenever the method returns false.
            result = new List<string>();

            // Ensure userPostBlockLib is initialized and valid
            if (string.IsNullOrWhiteSpace(Properties.Settings.Default.userPostBlockLib))
                return false;

            // Ensure the file exists at the specified path
            if (!File.Exists(Properties.Settings.Default.userPostBlockLib))
                return false;

            try
            {
                Database tmpDb = new Database(false, false);
                // The document that GetDocument returns for the temporary database is locked when
                // there is one; a side database has none, so no lock is taken then.
                Autodesk.AutoCAD.ApplicationServices.Document isolatedDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(tmpDb);

                using (isolatedDocument != null ? isolatedDocument.LockDocument() : null)
                {
                    Autodesk.AutoCAD.DatabaseServices.TransactionManager tm = tmpDb.TransactionManager;

                    tmpDb.ReadDwgFile(Properties.Settings.Default.userPostBlockLib, FileOpenMode.OpenForReadAndReadShare, true, null);
                    using (Transaction myT = tm.StartOpenCloseTransaction())
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(tmpDb.BlockTableId, OpenMode.ForRead);

                        // Every block table record is listed, including the model and paper space
                        // records.
                        foreach (ObjectId btrId in bt)
                        {

                            BlockTableRecord btr = (BlockTableRecord)myT.GetObject(btrId, OpenMode.ForRead);
                            // Add the block definition name to the output list
                            result.Add(btr.Name);
                        }
                        myT.Commit();
                    }
                    return true;
                }
            }
            catch(System.Exception ex)
            {
                LoggerUtility.Log("Exception - SignsCommon.CheckCellFolderPaths.GetAllCellNames: " + ex.Message);
                LoggerUtility.LogEx(ex);
                return false;
            }
        }

        /// <summary>
        /// Retrieves post cell names from the XML file.
        /// </summary>
        /// <param name="blocknames">The list of block names.</param>
        /// <returns>True if successful, otherwise false.</returns>
        public static bool GetPostCellNamesFromXml(out List<string> blocknames)
        {
            blocknames = new List<string>();

            if (!File.Exists(SettingsDefaultLocation))
            {
                LoggerUtility.Log("Settings file not found: " + SettingsDefaultLocation);
                return false;
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(SettingsDefaultLocation);
            
            // The path is relative to the document, so the root element must be named Settings.
            XmlNodeList postNameNodes = doc.SelectNodes("Settings/postCells/name");
            if (postNameNodes.Count == 0)
            {
                LoggerUtility.Log("No post cell names found in " + SettingsDefaultLocation + ".");
                return false;
            }            

            List<string> Block_Names=null;
            if (!GetAllBlockNamesFromLibrary(out Block_Names))
            {
                LoggerUtility.Log("Unable to get block names from " + Properties.Settings.Default.userPostBlockLib + ".");
                return false;
            }

            //Makes sure block name actually exists in library.
            foreach (XmlNode node in postNameNodes)
            {
                string postName = node.InnerText;
                // Contains compares case-sensitively, so a name differing only in case from the
                // library block is dropped.
                if (Block_Names.Contains(postName))
                    blocknames.Add(postName);
            }

            // Returns false when none of the listed names exists in the library, even though the
            // settings list is not empty.
            if (blocknames.Count==0)
            {
                LoggerUtility.Log("No valid block names found in " + SettingsDefaultLocation +
                    ". A valid block name must exist in the library " + Properties.Settings.Default.userPostBlockLib);
                return false;
            }
            return true;
        }
    }
}
