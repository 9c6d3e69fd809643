using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Common
{
    /// <summary>
    /// Provides fast accessor to active database, civil document, and the active UI.
    /// </summary>
    public static class Active
    {
        /// <summary>
        /// Every member reads the current active document, so each call can return a different
        /// drawing, and a call made with no document open fails.
        /// </summary>
        public static Editor Editor { get { return Document.Editor; } }
        public static void InfoMessage(string msg)
        {
            Editor.WriteMessage(msg + System.Environment.NewLine);
        } // end method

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
        public static Database Database { get { return Document.Database; } }
        public static CivilDocument CivilDoc { get { return CivilApplication.ActiveDocument; } }
        /// <summary>
        /// Gives the general note label styles of the active Civil 3D document.
        /// </summary>
        public static LabelStyleCollection NoteLabelStyles { get { return CivilApplication.ActiveDocument.Styles.LabelStyles.GeneralNoteLabelStyles; } }
    }
}
