using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using System;
using System.Runtime.CompilerServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BelneVel
{
    public static class Active
    {

        #region properties

        /// <summary>
        /// Each property reads the active document anew, so values follow document switches and
        /// throw when no document is open.
        /// </summary>
        public static Editor Editor
        {
            get
            {
                return Document.Editor;
            }
        }

        public static void InfoMessage(string msg) => Editor.WriteMessage(msg + " \n");

        public static Document Document
        {
            get
            {
                return Application.DocumentManager.MdiActiveDocument;
            }
        }

        public static DocumentCollection DocumentManager
        {
            get
            {
                return Application.DocumentManager;
            }
        }

        public static Database Database
        {
            get
            {
                return Document.Database;
            }
        }

        /// <summary>
        /// Each read starts a new transaction that the caller must dispose.
        /// </summary>
        public static Transaction StartTransaction
        {
            get
            {
                return Database.TransactionManager.StartTransaction();
            }
        }
        #endregion properties




        #region command overrides

        /// <summary>
        /// Execute the given AutoCAD command in the active Document. Writes a trailing space.
        /// </summary>
        /// <param name="command"></param>
        public static void RunCommand(string command) => Document.SendStringToExecute(command + " ", true, false, true);

        /// <summary>
        /// Similar to RunCommand. However, this method will clear the dynamic placement guide so reactors aren't fired.
        /// It will then execute an AutoCAD command in the active Document's drawing view by moving the mouse focus. Writes a trailing space.
        /// </summary>
        /// <param name="command"></param>
        public static void ExecCommand(string command, [CallerMemberName] string caller = "")
        {
            try
            {
                // The placement guide is cleared first so its reactors do not fire while the
                // command runs.
                PlacementGuide.ClearCommand();
                // Focus moves to the drawing view so the queued command goes there and not to a
                // dialog.
                Utils.SetFocusToDwgView();
                Active.RunCommand(command);
            }
            catch (System.Exception ex)
            {
                // Failures are only logged, so the caller does not learn the command was not sent.
                LoggerUtility.Log("WindowQuick." + caller + "(): " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        #endregion command overrides



        #region civil methods

        public static CivilDocument CivilDoc
        {
            get
            {
                return CivilApplication.ActiveDocument;
            }
        }

        public static LabelStyleCollection NoteLabelStyles
        {
            get
            {
                return CivilApplication.ActiveDocument.Styles.LabelStyles.GeneralNoteLabelStyles;
            }
        }
        #endregion civil methods
    }
}
