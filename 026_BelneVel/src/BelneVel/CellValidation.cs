/*
 * Checks that the blocks named in the signs XML can be found in the DWG libraries they point to,
 * then writes a plain-text report and opens it. ValidateCellsAvailable reads the XML up to three
 * times, each time with a fresh reader. The first pass opens each Class element's library, or the
 * custom guide file. The second looks up each Panel's block in the library opened for its Class,
 * and the third looks up each post entry's block_name in the post library. Opened side databases
 * go into one list that later passes search by file name, and the finally block disposes that
 * list. Report lines quote the XML line number, and each pass ends with a passed/total count.
 */
using System;
using System.IO;
using System.Xml;
using System.Text;
using System.Diagnostics;
using System.Windows;
using System.Collections.Generic;
using System.Linq;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;

using Autodesk.AutoCAD.ApplicationServices;

namespace BelneVel
{
    public static class CellValidation
    {
        /// <summary>
        /// Checks that the block libraries and blocks referenced by the signs xml are available and writes a report.
        /// </summary>
        /// <param name="PeltelinSignsXmlDocPath">Path of the signs xml file.</param>
        public static void ValidateCellsAvailable(string PeltelinSignsXmlDocPath)
        {
            //Needed to dispose of database when we're done.
            List<Database> Databases = new List<Database>();

            // Any exception escaping the passes is logged by the catch below, so no report is
            // written or opened in that case; the finally block still disposes every database
            // opened so far.
            try
            {
                // Stops before any prompt when the XML path does not exist.
                if (!File.Exists(PeltelinSignsXmlDocPath))
                {
                    MessageBox.Show("PELTELIN.Signs.xml not found.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Any answer other than OK, including closing the box, ends the method before any
                // file is read.
                var result = MessageBox.Show("Block validation will take about 30 seconds to generate report." + Environment.NewLine + "Continue?", "Block Validation", MessageBoxButton.OKCancel);
                if (result != MessageBoxResult.OK) { return; }                

                var xmlReader = XmlReader.Create(PeltelinSignsXmlDocPath);
                // LineNumber reports the line of the node the reader currently sits on, which is
                // the number every report message quotes.
                IXmlLineInfo lineInfo = (IXmlLineInfo)xmlReader; //Used to give the line number for blacks missing from the library.

                StringBuilder stringBuilder = new StringBuilder();
                // NumCells and NumPassed serve as the total and pass counters for all three passes
                // and are reset after each summary line.
                int NumCells = 0;
                int NumPassed = 0;
                // Each section string holds the name of the most recent element seen at one depth:
                // xsection for depth 1, ysection 2, zsection 3, yysection 4, zzsection 5,
                // xxsection 6.
                string xsection = string.Empty;
                string ysection = string.Empty;
                string zsection = string.Empty;
                string yysection = string.Empty;
                string zzsection = string.Empty;
                string xxsection = string.Empty;
                string cellname = string.Empty;
                string library = string.Empty;

                //Load in guide sign block file if valid.
                if (!File.Exists(Properties.Settings.Default.userCustomGuide))
                {                    
                    stringBuilder.AppendLine("Custom file not found \"" + Properties.Settings.Default.userCustomGuide + "\"");
                }
                else
                {
                    // Opening the guide file first puts its database in the list, so in the first
                    // pass every class that uses the guide file matches it by OriginalFileName and
                    // passes without a second read.
                    Database guideDatabase = new Database(false, false);
                    // When GetDocument finds no document for the database, acDocLib is null and
                    // the using statement takes no lock.
                    var acDocLib = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(guideDatabase);

                    try
                    {
                        using (acDocLib?.LockDocument())
                        {
                            // The file is opened read-only with read sharing, and the database
                            // joins the list only after ReadDwgFile succeeds.
                            guideDatabase.ReadDwgFile(Properties.Settings.Default.userCustomGuide, FileOpenMode.OpenForReadAndReadShare, true, null);
                            Databases.Add(guideDatabase);
                        }
                    }
                    catch
                    {
                        // A failed load is only reported; later classes that use the guide file
                        // then take the normal path below and try to open it again.
                        stringBuilder.AppendLine("Custom file failed to load \"" + Properties.Settings.Default.userCustomGuide + "\"");
                    }
                }

                //Check library used per class.
                while (xmlReader.Read())
                {
                    // Only element start nodes matter; end tags, text and whitespace are skipped.
                    if (xmlReader.NodeType != XmlNodeType.Element) { continue; }

                    // Depth counts from the root element at 0, so depth 1 is a top-level section;
                    // its name stays in force for the nested elements the reader visits next in
                    // document order.
                    if (xmlReader.Depth == 1)
                    {
                        xsection = xmlReader.Name;
                        continue;
                    }

                    if (xmlReader.Depth != 2) { continue; }  

                    if (xsection != "SignPanels") { continue; }

                    if (xmlReader.Name != "Class") { continue; }

                    // Every Class under SignPanels counts toward the total, whether or not it has
                    // a library attribute.
                    NumCells++;

                    if (string.IsNullOrEmpty(xmlReader.GetAttribute("library")))
                    {
                        stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Class missing \"library\" attribute.");
                    }
                    else
                    {
                        cellname = xmlReader.GetAttribute("name");                        
                        library = xmlReader.GetAttribute("library");
                        string libraryPath = string.Empty;

                        //Check if library is guide file
                        if (PeltelinSigns.appSettings.UseGuideSign(cellname))
                            libraryPath = Properties.Settings.Default.userCustomGuide;
                        else
                            libraryPath = Properties.Settings.Default.userPanelBlockFolder + library;

                        // Libraries are matched by the exact path string, so a class naming a
                        // library that an earlier class already loaded passes without another
                        // read. The path joins the folder setting and the attribute as plain
                        // strings: a folder of Blocks\ and a library of Signs.dwg give
                        // Blocks\Signs.dwg, and no separator is added.
                        if (Databases.Any(a => a.OriginalFileName == libraryPath))
                        {
                            NumPassed++;
                        }
                        else if (!File.Exists(libraryPath))
                        {
                            stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Library file not found \"" + libraryPath + "\"");
                        }
                        else
                        {
                            Database blockDatabase = new Database(false, false);
                            var acDocLib = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(blockDatabase);

                            try
                            {
                                using (acDocLib?.LockDocument())
                                {
                                    blockDatabase.ReadDwgFile(libraryPath, FileOpenMode.OpenForReadAndReadShare, true, null);
                                    Databases.Add(blockDatabase);
                                }
                            }
                            catch
                            {
                                stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Library file failed to load \"" + libraryPath + "\"");
                                // Skipping the pass count makes a library that exists but fails to
                                // load count as failed.
                                continue;
                            }

                            NumPassed++;
                        }
                    }
                }
                // Library summary, then the counters restart for the panel pass.
                stringBuilder.AppendLine("Library files passed: " + NumPassed + "/" + NumCells);
                stringBuilder.AppendLine("");
                NumPassed = 0;
                NumCells = 0;

                //Check validity of each block under the library
                //Start over, need to run one IXmlLineInfo per Read()
                xmlReader = XmlReader.Create(PeltelinSignsXmlDocPath);
                // The line-info view must come from the new reader, or the reported line numbers
                // would stay those of the finished first reader.
                lineInfo = (IXmlLineInfo)xmlReader;

                while (xmlReader.Read())
                {
                    if (xmlReader.NodeType != XmlNodeType.Element) { continue; }

                    if (xmlReader.Depth == 1)
                    {
                        xsection = xmlReader.Name;
                        continue;
                    }

                    if (xmlReader.Depth == 2)
                    {
                        ysection = xmlReader.Name;
                        // Name and library come from the depth-2 element and stay in force for its
                        // depth-3 children, so each Panel is checked against the library of the
                        // Class that encloses it.
                        cellname = xmlReader.GetAttribute("name");
                        library = xmlReader.GetAttribute("library");
                        continue;
                    }

                    if (xmlReader.Depth != 3) { continue; }   
                    
                    if (xsection != "SignPanels") { continue; }

                    if (ysection != "Class") { continue; }

                    if (xmlReader.Name != "Panel") { continue; }

                    // Every Panel under a Class counts toward the total, including those missing a
                    // block attribute.
                    NumCells++;

                    if (string.IsNullOrEmpty(xmlReader.GetAttribute("block")))
                    {
                        stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Panel missing \"block\" attribute.");
                    }
                    else
                    {
                        string blockname2 = xmlReader.GetAttribute("block");
                        string libraryPath = string.Empty;

                        //Check if library is guide file
                        if (PeltelinSigns.appSettings.UseGuideSign(cellname))
                            libraryPath = Properties.Settings.Default.userCustomGuide;
                        else
                            libraryPath = Properties.Settings.Default.userPanelBlockFolder + library;

                        // Panels whose library never loaded count toward the total but add no
                        // message, since the first pass already reported that library.
                        if (!Databases.Any(a => a.OriginalFileName == libraryPath))
                        {
                            continue;
                        }

                        Database blockDatabase = Databases.First(a => a.OriginalFileName == libraryPath);
                        using (Transaction transaction = blockDatabase.TransactionManager.StartOpenCloseTransaction())
                        {
                            // The block table is opened read-only, and Has checks the panel's
                            // block name against the block definitions in that library.
                            BlockTable blockTable = (BlockTable)transaction.GetObject(blockDatabase.BlockTableId, OpenMode.ForRead);

                            if (!blockTable.Has(blockname2))
                            {
                                stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Panel \"" + blockname2 + "\" not found in \"" + libraryPath + "\".");
                                // Leaving here ends the transaction through the using block and
                                // skips the pass count.
                                continue;
                            }
                        }

                        NumPassed++;
                    }
                }

                stringBuilder.AppendLine("Panel blocks passed: " + NumPassed + "/" + NumCells);
                stringBuilder.AppendLine("");
                NumPassed = 0;
                NumCells = 0;

                // The third pass runs only when the post library loads, so no post summary line
                // appears otherwise.
                bool loadedDatabase = false;

                //Check post blocks
                if (!File.Exists(Properties.Settings.Default.userPostBlockLib))
                {
                    stringBuilder.AppendLine("Post file not found \"" + Properties.Settings.Default.userPostBlockLib + "\"");
                }
                else
                {
                    Database blockDatabase = new Database(false, false);
                    var acDocLib = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(blockDatabase);

                    try
                    {
                        using (acDocLib?.LockDocument())
                        {
                            blockDatabase.ReadDwgFile(Properties.Settings.Default.userPostBlockLib, FileOpenMode.OpenForReadAndReadShare, true, null);
                            Databases.Add(blockDatabase);
                            loadedDatabase = true;
                        }
                    }
                    catch
                    {
                        stringBuilder.AppendLine("Post file failed to load \"" + Properties.Settings.Default.userPostBlockLib + "\"");
                    }
                }

                if (loadedDatabase)
                {
                    xmlReader = XmlReader.Create(PeltelinSignsXmlDocPath);
                    lineInfo = (IXmlLineInfo)xmlReader;

                    while (xmlReader.Read())
                    {
                        if (xmlReader.NodeType != XmlNodeType.Element) { continue; }

                        if (xmlReader.Depth == 1)
                        {
                            xsection = xmlReader.Name;
                            continue;
                        }

                        if (xmlReader.Depth == 2)
                        {
                            ysection = xmlReader.Name;
                            continue;
                        }

                        if (xmlReader.Depth == 3)
                        {
                            zsection = xmlReader.Name;
                            continue;
                        }

                        if (xmlReader.Depth == 4)
                        {
                            yysection = xmlReader.Name;
                            continue;
                        }

                        if (xmlReader.Depth == 5)
                        {
                            zzsection = xmlReader.Name;
                            continue;
                        }

                        if (xmlReader.Depth == 6)
                        {
                            xxsection = xmlReader.Name;
                            continue;
                        }

                        // Only depth-7 elements are post entries, and only when their ancestors
                        // from depth 1 down are SignPosts, Options, InstallationMethod, Mounting,
                        // State and SignType, checked in the lines below.
                        if (xmlReader.Depth != 7) { continue; }

                        if (xsection != "SignPosts") { continue; }

                        if (ysection != "Options") { continue; }

                        if (zsection != "InstallationMethod") { continue; }

                        if (yysection != "Mounting") { continue; }

                        if (zzsection != "State") { continue; }

                        if (xxsection != "SignType") { continue; }

                        NumCells++;

                        if (string.IsNullOrEmpty(xmlReader.GetAttribute("block_name")))
                        {
                            stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Post missing \"block_name\" attribute.");
                        }
                        else
                        {
                            string blockname2 = xmlReader.GetAttribute("block_name");

                            // The post database was added to the list just before this pass, so
                            // the last entry is the post library.
                            Database blockDatabase = Databases[Databases.Count - 1];
                            using (Transaction transaction = blockDatabase.TransactionManager.StartOpenCloseTransaction())
                            {
                                BlockTable blockTable = (BlockTable)transaction.GetObject(blockDatabase.BlockTableId, OpenMode.ForRead);

                                if (!blockTable.Has(blockname2))
                                {
                                    stringBuilder.AppendLine("Line " + lineInfo.LineNumber + ": Post \"" + blockname2 + "\" not found in \"" + Properties.Settings.Default.userPostBlockLib + "\".");
                                    continue;
                                }
                            }

                            NumPassed++;
                        }
                    }
                    stringBuilder.AppendLine("Post blocks passed: " + NumPassed + "/" + NumCells);
                }


                // The report replaces any existing file at Program.BlockLogFilePath and is then
                // opened through the shell with the program associated with that file type.
                StreamWriter file = new StreamWriter(Program.BlockLogFilePath);
                file.Write(stringBuilder.ToString());
                file.Close();
                Process.Start(new ProcessStartInfo(Program.BlockLogFilePath) { UseShellExecute = true });
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("ToolboxSettings.cs - btnValidateBlocks_Click " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            finally
            {
                //Clear database from memory.
                foreach (Database dataA in Databases) if (dataA != null) dataA.Dispose();
            }
        }
    }
}
