/*
 * Hooks the plug-in into AutoCAD's load and unload cycle and exposes the entry points that open
 * the main form. Initialize prepares the company and logger folders and sets up logging, then
 * subscribes to document teardown, which Terminate undoes. Each entry point re-attaches the
 * settings save handler before opening its form, so settings changed there get saved.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Common;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Interop;
using Window = System.Windows.Window;
namespace PlaceBlockGroupCore
{
    public partial class ApplicationStartup : IExtensionApplication
    {

        public void Initialize()
        {
            Program.GetAndEnsureCompanyFolder();

            LoggerUtility.Initialize(Program.GetAndEnsureLoggerFolder(), Program.LoggerUtilityFileName);
            Active.DocumentManager.DocumentToBeDestroyed += OnDocumentToBeDestroyed;
            LoggerUtility.Log($"INITIALIZED {Program.EnglishReadablePluginName}");
        }

        public void Terminate()
        {
            Active.DocumentManager.DocumentToBeDestroyed -= OnDocumentToBeDestroyed;
        }

        private void OnDocumentToBeDestroyed(object sender, DocumentCollectionEventArgs e)
        {
        }

        [CommandMethod("PlaceBlockGroup")]
        public void LoadMainPlaceBlockGroup()
        {
            LoggerUtility.Log($"ATTEMPTING TO LOAD {Program.EnglishReadablePluginName} ...");
            // Save the last settings if any were changed in a previous instance of PBG.
            Properties.Settings.Default.PropertyChanged -= Program.SaveSettings;
            // Removing before adding keeps a single SaveSettings subscription across repeated
            // runs; a bare += would stack handlers and save once per extra subscription on every
            // change.
            Properties.Settings.Default.PropertyChanged += Program.SaveSettings;

            Forms.FormLoader.MainUserForm(null, false);

        }

        /// <summary>
        /// This will load the main user form with values.
        /// </summary>
        /// <param name="payitems"></param>
        public void LoadMainPlaceBlockGroupWithPayItem(List<string> payitems)
        {
            List<MiniPayItem> newPayItems = new List<MiniPayItem>();
            // Each entry is expected as id;block, e.g. " 0700-1 ; SIGN " gives id 0700-1 and block
            // SIGN after trimming; entries without a semicolon are dropped, and any segments after
            // the second are ignored.
            foreach (string payitem in payitems)
            {
                string[] idAndBlock = payitem.Split(';');
                if (idAndBlock.Length > 1)
                {
                    newPayItems.Add(new MiniPayItem(idAndBlock[0].Trim(), idAndBlock[1].Trim()));
                }
            }

            // When nothing parses, it logs and returns without touching the settings handler or
            // opening the form.
            if (newPayItems.Count < 1)
            {
                LoggerUtility.Log($"No Pay Items were passed to the Place Block Group command.");
                return;
            }

            LoggerUtility.Log($"ATTEMPTING TO LOAD {Program.EnglishReadablePluginName} ...");
            // Save the last settings if any were changed in a previous instance of PBG.
            Properties.Settings.Default.PropertyChanged -= Program.SaveSettings;
            Properties.Settings.Default.PropertyChanged += Program.SaveSettings;
            Forms.FormLoader.MainUserForm(newPayItems, false);


        }

        /// <summary>
        /// Command that reopens the main form through the position recovery path rather than the
        /// normal loader.
        /// </summary>
        [CommandMethod("PBGRECOVER")]
        public void LoadMainPBGPositionRecovery()
        {
            LoggerUtility.Log($"ATTEMPTING TO RECOVER FORM POSITIONS: {Program.EnglishReadablePluginName} ...");
            // Save the last settings if any were changed in a previous instance of PBG.
            Properties.Settings.Default.PropertyChanged -= Program.SaveSettings;
            Properties.Settings.Default.PropertyChanged += Program.SaveSettings;

            PlaceBlockGroupCore.Forms.FormLoader.MainUserFormRecover();
        }

    }
}
