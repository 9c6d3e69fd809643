/*
 * Provides two AutoCAD commands and a handler that creates a new drawing from a seed (template)
 * file. One command clears the saved preferences. The other opens a modeless form prefilled from
 * those preferences. The handler subscribes to the form's static button event when the extension
 * loads. When the event fires, it writes the form's selections back to the settings, copies the
 * seed file to the chosen output path, opens the new file, and runs the form's semicolon-separated
 * action commands. The saved settings are the state shared across all three: cleared by one
 * command, read by the other, written by the handler.
 */
using System;
using Autodesk.AutoCAD.Runtime;
using System.IO;
using System.Windows.Forms;
using CreateFileGUI;
using Autodesk.AutoCAD.ApplicationServices;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.ApplicationServices.Core;



namespace CreateFileACad
{
    public class CreateFileACad : IExtensionApplication
    {
        
        
        /// <summary>
        /// Passed to every form this class creates, so that the form knows which platform it is
        /// working for.
        /// </summary>
        public static CreateFileGUI.CaddPlatform caddPlatform = CaddPlatform.OpenRoads;
        private static string dataShortFolder = string.Empty;

        /// <summary>
        /// Instance field that is filled from the saved county only while it is empty, so later
        /// runs on the same instance keep the first county read.
        /// </summary>
        string projectCounty = string.Empty;


        [CommandMethod("CreateFileClearPrefs", CommandFlags.Transparent)]
        public void CreateFileClearPrefs()
        {

            // Blanking each value and then saving makes the next CreateFileAcad open the form with
            // no prior project list, discipline, group, type or county.
            Properties.Settings.Default.activeProjectList = string.Empty;
            Properties.Settings.Default.activeDiscipline = string.Empty;
            Properties.Settings.Default.activeFileGroup = string.Empty;
            Properties.Settings.Default.activeFileType = string.Empty;
            Properties.Settings.Default.activeCounty = string.Empty;
            Properties.Settings.Default.Save();
        }



        [CommandMethod("CreateFileAcad", CommandFlags.Transparent)]
        public void CreateFile()
        {
            string activeProjectList = Properties.Settings.Default.activeProjectList;
            if (string.IsNullOrEmpty(projectCounty))
            {
                projectCounty = Properties.Settings.Default.activeCounty;
            }

            // The active drawing's name is passed in along with the saved selections, so the form
            // opens with the last choices the handler recorded.
            CreateFileGUI.FormCreateFile createfile = new CreateFileGUI.FormCreateFile(caddPlatform,  activeProjectList,
                Properties.Settings.Default.activeDiscipline,
                Properties.Settings.Default.activeFileGroup,
                Properties.Settings.Default.activeFileType,
                projectCounty,
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name);


            // The dialog is modeless, so this command returns at once and all file creation
            // happens later in CreateFileButtonPushed.
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(createfile);
        }

        void  IExtensionApplication.Initialize()
        {
            // The event is static, so one subscription covers every form instance opened by
            // CreateFile.
            CreateFileGUI.FormCreateFile.CreateFileButtonPushed += new EventHandler<CustomEventArgs>(CreateFileButtonPushed);
        }

        void  IExtensionApplication.Terminate()
        {
           // A new delegate still unsubscribes here because delegate equality compares the target
           // and method, and this handler is static.
           CreateFileGUI.FormCreateFile.CreateFileButtonPushed -= new EventHandler<CustomEventArgs>(CreateFileButtonPushed);
        }

        /// <summary>
        /// Returns true only when the seed exists and was copied; on a missing seed it shows a
        /// message and returns false, so the caller skips opening the file.
        /// </summary>
        private static bool CopyFile(string seedfilename, string outfilename)
        {

            bool Result = false;
            FileInfo seedFile = new FileInfo(seedfilename);
            if (seedFile.Exists)
            {
                // The overwrite flag replaces an existing output, so callers must confirm
                // replacement first, as the handler does.
                File.Copy(seedfilename, outfilename, true);

                FileAttributes attr = File.GetAttributes(outfilename);
                FileInfo outputFile = new FileInfo(outfilename);
                // The copy can carry the seed's read-only attribute, so it is cleared to leave the
                // new drawing editable, and its write time is set to now.
                outputFile.IsReadOnly = false;
                outputFile.LastWriteTime = DateTime.Now;

                Result = true;
            }
            else
            {
                MessageBox.Show("Template file: " + seedfilename + "\r\n Cannot be found");
            }

            return Result;
        }

        /// <summary>
        /// The sender must be the FormCreateFile that raised the event, because the cast below
        /// fails otherwise and the outer catch then shows the error.
        /// </summary>
        private static void CreateFileButtonPushed(object sender, CustomEventArgs e)
        {

            try
            {
                Cursor.Current = Cursors.WaitCursor;
    
                CreateFileGUI.FormCreateFile createFile = (CreateFileGUI.FormCreateFile)sender;
                // Each control is matched by its designer name, and any control not listed is
                // ignored.
                foreach (Control c in createFile.Controls)
                {
                    switch (c.Name)
                    {
                        case "comboBoxProject":
                            ComboBox projComboBox = (ComboBox)c;
                            string projectList = string.Empty;
                            foreach (string s in projComboBox.Items)
                            {
                                // Items are joined with '|' and repeats are skipped; for example,
                                // items A, B, A build "|A|B", which the trim turns into "A|B".
                                if (!projectList.Contains(s))
                                {
                                    projectList = projectList + "|" + s;
                                }
                            }
                            projectList = projectList.TrimStart('|');
                            Properties.Settings.Default.activeProjectList = projectList;
                            break;
                        case "comboBoxDiscipline":
                            ComboBox cboxDiscipline = (ComboBox)c;
                            Properties.Settings.Default.activeDiscipline = cboxDiscipline.Text;
                            break;
                        case "comboBoxFileGroup":
                            ComboBox cboxFilegroup = (ComboBox)c;
                            Properties.Settings.Default.activeFileGroup = cboxFilegroup.Text;
                            break;
                        case "dataGridViewFileType":
                            DataGridView dataGridViewFileType = (DataGridView)c;
                            // The file type saved is the first cell of the grid's current row.
                            Properties.Settings.Default.activeFileType = (string)dataGridViewFileType.CurrentRow.Cells[0].Value;
                            break;
                        case "comboBoxCounty":
                            ComboBox cboxCounty = (ComboBox)c;
                            Properties.Settings.Default.activeCounty = cboxCounty.Text;
                            break;
                        default: break;

                    }
                }
                // Settings are saved before any file work, so the selections persist even if the
                // user later cancels or the copy fails.
                Properties.Settings.Default.Save();


                if (createFile.buttonTypePushed == "createopen")
                {
                    // The check is case-insensitive; if the user answers No, the handler returns
                    // before anything is copied.
                    if (!createFile.outputFilename.ToLower().Contains(dataShortFolder.ToLower()))
                    {
                        if (MessageBox.Show("Selected output project folder does not match current datashortcut project folder\r\nDo you want to proceed?", "Project Folder", MessageBoxButtons.YesNo) == DialogResult.No)
                        {
                            return;
                        }
                    }

                    FileInfo outputFile = new FileInfo(createFile.outputFilename);
                    bool doCreateFile = true;
                    if (outputFile.Exists)
                    {
                        // The names are compared case-insensitively, which keeps the handler from
                        // copying over the drawing that is currently open.
                        if (createFile.outputFilename.ToLower() == Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name.ToLower())
                        {
                            MessageBox.Show("Can not overwrite current open design file");
                            doCreateFile = false;
                        }
                        else
                        {
                            // Only OK allows the existing file to be replaced; Cancel leaves
                            // doCreateFile false and nothing happens.
                            if (MessageBox.Show("File: " + createFile.outputFilename +
                                                " already exists. Would you like to replace file?", "File Exists",
                                                MessageBoxButtons.OKCancel) == DialogResult.OK)
                            {
                                doCreateFile = true;
                            }
                            else
                            {
                                doCreateFile = false;
                            }
                        }
                    }
                    if (doCreateFile)
                    {
                        bool success = false;

                        success = CopyFile(createFile.seedFilename, createFile.outputFilename);
                        if (success)
                        {
                            // The file is opened with read-only set to false.
                            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(createFile.outputFilename,false);

                            string textBoxActionCommands = createFile.textBoxAction.Text;
                            // Action commands are separated by semicolons; for example, "zoom
                            // e;;regen" yields "zoom e", an empty entry that is skipped, and
                            // "regen".
                            string[] actionCommands = textBoxActionCommands.Split(';');
                            if (actionCommands.Length > 0)
                            {
                                foreach (string actionCommand in actionCommands)
                                {
                                    string command = actionCommand.ToLower();
                                    // The two plot-scale entries are skipped in any letter case,
                                    // and each command's exception is swallowed so the remaining
                                    // commands still run.
                                    if (command.ToLower() != "mdl l plotscale" && command.ToLower() != "plotscale set" && !String.IsNullOrEmpty(actionCommand))
                                    { try { Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.Command(actionCommand); } catch {} }
                                } 
                            }

                          
                            // The sequence number advances only after a successful copy and open,
                            // so a cancelled or failed attempt does not use up a number.
                            createFile.IncrementSequenceNumber();
                        }
                    }
                }
                else if (createFile.buttonTypePushed == "close")
                {

                }
            
                
            }
            catch (System.Exception ex)
            { MessageBox.Show(ex.Message); }
            finally
            {
                // The finally block restores the cursor on every path, including the early return
                // and caught exceptions.
                Cursor.Current = Cursors.Default;
            }

        }
    }
}
