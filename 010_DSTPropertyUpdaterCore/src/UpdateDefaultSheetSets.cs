/*
 * An AutoCAD command reads a project location XML from a fixed path and loads the project
 * properties XML that it names. It then rewrites a fixed group of sheet set (.dst) files in the
 * project's Data folder. For each matching file it opens the sheet set database and locks it. It
 * then points the new-sheet location at the Data folder, copies project values into custom sheet
 * set properties chosen by name, turns off the template prompt, and unlocks and closes the
 * database. A failure on one file is shown in a message box and processing continues with the next
 * file. The success message appears only when no file failed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using ACSMCOMPONENTS25Lib;
using PELTELIN.CADD.Common.Xml.Data;

namespace DSTPropertyUpdaterCore
{
    public class UpdateDefaultSheetSets
    {
        /// <summary>
        /// The attribute registers this method as the AutoCAD command UpdateSheetSets, so it runs
        /// when that command is typed.
        /// </summary>
        [Autodesk.AutoCAD.Runtime.CommandMethod("UpdateSheetSets")]
        public void UpdateSheetSets()
        {
            // File paths are gathered first and processed in a second loop, so only files that
            // pass the name filter are opened.
            List<string> dstFilePaths = new List<string>();
            // This is set only in the per-file catch, and it decides whether the final success
            // message is shown.
            bool failed = false;

            // Both XML loads run outside any try block, so an exception here ends the command
            // before any sheet set is opened.
            NewProjectLocationInfoXmlData newProjectLocationInfoXmlData = NewProjectLocationInfoXmlData.DeserializeNewProjectLocationInfoXmlData(@"C:\Projects\NewProjectLocationInfo.xml");

            //################################################################
            // Project Properties XmlData
            //################################################################
            ProjectPropertiesXmlData projectPropertiesXmlData = ProjectPropertiesXmlData.DeserializeProjectPropertiesXMLFile(newProjectLocationInfoXmlData.ProjectPropertiesXmlFilePath);


            // The Data folder is built by plain string concatenation with a backslash, so the
            // project directory path is expected to have no trailing separator.
            DirectoryInfo dstDirectoryInfo = new DirectoryInfo(newProjectLocationInfoXmlData.ProjectDirectoryPath + "\\Data");

            foreach (FileInfo file in dstDirectoryInfo.EnumerateFiles("*.dst"))
            {
                // The names are compared exactly and are case-sensitive, so any other .dst file in
                // the folder, or a name that differs only in letter case, is skipped.
                if (file.Name== "PELTELIN ARCHTECTURAL.dst" || file.Name == "PELTELIN GEOLOGIST.dst" || file.Name == "PELTELIN LANDSCAPE ARCHITECT.dst" || file.Name == "PELTELIN MASTER SHEET SET TEMPLATE.dst"  || file.Name == "PELTELIN SURVEYING.dst")
                { 
                    dstFilePaths.Add(file.FullName); 
                }


            }



            // Process the found DST files
            foreach (string dstFilePath in dstFilePaths)
            {
                // This folder is used only to work out the project root inside the try block.
                string dstFileDir = Path.GetDirectoryName(dstFilePath);

                // Check for DST File
                if (File.Exists(dstFilePath))
                {
                    // These objects are created before the try block so the catch can unlock and
                    // close them. The database and sheet set are replaced once OpenDatabase
                    // succeeds.
                    AcSmSheetSetMgr pSheetSetMgr = new AcSmSheetSetMgr();
                    AcSmDatabase sheetSetDatabase = new AcSmDatabase();
                    AcSmSheetSet pMasterSheetSet = new AcSmSheetSet();

                    try
                    {

                        // Goes up one folder from the set's own folder, e.g. "C:\Projects\P1\Data"
                        // gives "C:\Projects\P1", so sheetLocation below is that same Data folder
                        // again. A path with no directory separator makes LastIndexOf return -1,
                        // Substring throws, and the catch handles that file.
                        var projectRoot = dstFileDir.Substring(0, dstFileDir.LastIndexOf(Path.DirectorySeparatorChar));


                        // Open DST Database
                        sheetSetDatabase = pSheetSetMgr.OpenDatabase(dstFilePath, false);
                        // The same sheet set object is used later for the property enumeration and
                        // the template-prompt flag.
                        pMasterSheetSet = sheetSetDatabase.GetSheetSet();

                        // The returned bool is ignored. If the database is already locked, no new
                        // lock is taken here.
                        LockAcSmDatabase(sheetSetDatabase);

                        // Set Sheet Set Location
                        var sheetLocation = projectRoot + "\\Data";
                        // The existing file reference is fetched, given the new folder name, and
                        // then written back with SetNewSheetLocation.
                        IAcSmFileReference pNewSheetLocation = sheetSetDatabase.GetSheetSet().GetNewSheetLocation();
                        pNewSheetLocation.SetFileName(sheetLocation);
                        sheetSetDatabase.GetSheetSet().SetNewSheetLocation(pNewSheetLocation);






                        //################################################################    
                        // Project Properties XmLData
                        //################################################################




                        IAcSmEnumProperty pPropEnum = pMasterSheetSet.GetCustomPropertyBag().GetPropertyEnumerator();

                        // Iterate Through Sheet Set Properties
                        string strParam = "";
                        AcSmCustomPropertyValue pValue = null;
                        // Next returns the property name and value through out parameters. The
                        // loop below treats a null value as the end of the enumeration.
                        pPropEnum.Next(out strParam, out pValue);
                        


                        // Later cases check this count before indexing, so a missing second or
                        // third location leaves that property unchanged instead of throwing.
                        int locationCount = projectPropertiesXmlData.Locations.Location.Count;


                        while (pValue != null)
                        {

                            // Is it a Custom Sheet Set Property ?
                            if (pValue.GetFlags() == PropertyFlags.CUSTOM_SHEET_PROP)
                            {

                                // Only the property names listed below are written. The names must
                                // match exactly.
                                switch (strParam)
                                {

                                    case "FPID1":
                                        pValue.SetValue(projectPropertiesXmlData.GetFinancialIdentificationNumber());
                                        break;

                                    case "CountyNumber1":
                                        // For example, with two locations CountyNumber1 and
                                        // CountyNumber2 are set, and CountyNumber3 keeps its
                                        // existing value.
                                        if (locationCount < 1) break;
                                        pValue.SetValue(projectPropertiesXmlData.Locations.Location[0].CountyCode);
                                        break;

                                    case "CountyNumber2":
                                        if (locationCount < 2) break;
                                        pValue.SetValue(projectPropertiesXmlData.Locations.Location[1].CountyCode);
                                        break;


                                    case "CountyNumber3":
                                        if (locationCount < 3) break;
                                        pValue.SetValue(projectPropertiesXmlData.Locations.Location[2].CountyCode);
                                        break;

                                    case "County1":
                                        if (locationCount < 1) break;
                                        pValue.SetValue(projectPropertiesXmlData.Locations.Location[0].CountyName);
                                        break;

                                    case "County2":
                                        if (locationCount < 2) break;
                                        pValue.SetValue(projectPropertiesXmlData.Locations.Location[1].CountyName);
                                        break;

                                    case "County3":
                                        if (locationCount < 3) break;
                                        pValue.SetValue(projectPropertiesXmlData.Locations.Location[2].CountyName);
                                        break;

                                    case "PELTELINProjectManager":
                                        pValue.SetValue(projectPropertiesXmlData.ProjectManager);
                                        break;

                                    case "ProjectDescription":
                                        pValue.SetValue(projectPropertiesXmlData.ProjectDescription);
                                        break;


                                    case "RoadNumber":

                                        // Road numbers are joined as a comma-separated list. For
                                        // example, roads 9 and 95 build "9, 95, ", which the trim
                                        // turns into "9, 95". An empty list writes an empty
                                        // string.
                                        string strRoadNumbers = "";
                                        foreach (ProjectPropertiesXmlData.StateRoadXmlData stateRoadXmlData in projectPropertiesXmlData.StateRoads.StateRoad)
                                        {
                                            strRoadNumbers += stateRoadXmlData.StateRoadNumber + ", ";
                                        }
                                        // TrimEnd removes every trailing comma and space
                                        // character, not just the last separator.
                                        strRoadNumbers = strRoadNumbers.TrimEnd(',', ' ');

                                        pValue.SetValue(strRoadNumbers);

                                        break;



                                    // Custom properties with any other name keep their current
                                    // values.
                                    default:
                                        break;
                                }


                            }

                            // Goto Next Sheet Sheet Set Property
                            pPropEnum.Next(out strParam, out pValue);

                        }



                        //################################################################
                        // Master Sheet Set
                        //################################################################


                        // Prompt for DWT 
                        pMasterSheetSet.SetPromptForDwt(false);


                        // Unlock Database 
                        UnlockAcSmDatabase(sheetSetDatabase);

                        // Close Sheet Set Manager
                        pSheetSetMgr.Close(sheetSetDatabase);

                    }
                    catch (Exception ex)
                    {
                        // On any failure the lock is released and the database closed so the file
                        // is not left open, the failure is shown, then the loop moves on to the next set.
                        string strErrorMessage = ex.Message;

                        // Unlock Database 
                        UnlockAcSmDatabase(sheetSetDatabase);

                        // Close Sheet Set Manager
                        pSheetSetMgr.Close(sheetSetDatabase);

                        // The message box blocks until the user clicks OK, and then the loop
                        // continues with the next file.
                        failed = true;
                        MessageBox.Show(Path.GetFileName(dstFilePath) + " was not updated:\n\n" + strErrorMessage
                                        ,"Update Project Default DST Files",MessageBoxButtons.OK,MessageBoxIcon.Error);
                    }

                }


            }


            // If any file failed, only the per-file error boxes are shown, with no summary
            // message.
            if (!failed)
                MessageBox.Show("Project DST files Successfully Updated.\n\nPlease Close Civil3D to complete the Create Project Process."
                                ,"Update Project Default DST Files",MessageBoxButtons.OK,MessageBoxIcon.Information);
        }




        //################################################################
        // Sheet Set Database Methods
        //################################################################
        // Lock Sheet Set
        private bool LockAcSmDatabase(AcSmDatabase oSheetDb)
        {
            // LockDb is called only when the database reports it is unlocked. The method returns
            // true only when it made that call.
            if (oSheetDb.GetLockStatus() == AcSmLockStatus.AcSmLockStatus_UnLocked)
            {
                oSheetDb.LockDb(oSheetDb);
                return true;
            }
            return false;
        }

        // Unlock Sheet Set
        private bool UnlockAcSmDatabase(AcSmDatabase oSheetDb)
        {
            // Only a lock held locally is released. A database in any other lock state is left as
            // it is, and the method returns false.
            if (oSheetDb.GetLockStatus() == AcSmLockStatus.AcSmLockStatus_Locked_Local)
            {
                oSheetDb.UnlockDb(oSheetDb);
                return true;
            }
            return false;
        }



    }
}
