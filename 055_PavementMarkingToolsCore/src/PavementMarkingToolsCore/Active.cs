/*
 * Static accessors that resolve, at each read, the current AutoCAD document with its editor and
 * database, the document manager, and the active Civil 3D document with its general note label
 * styles. AlignmentHighlight uses its Editor to refresh the screen.
 */
using System;

using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.AutoCAD.EditorInput;

namespace PavementMarkingToolsCore
{
    public static class Active
    {
        public static Editor Editor
        {
            get { return Document.Editor; }
        }

        /// <summary>
        /// Throws when no document is active, since Editor reads Document.Editor.
        /// </summary>
        public static void InfoMessage(string msg)
        {
            Editor.WriteMessage(msg + Environment.NewLine);
        }

        public static Autodesk.AutoCAD.ApplicationServices.Document Document
        {
            get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument; }
        }

        public static Autodesk.AutoCAD.ApplicationServices.DocumentCollection DocumentManager
        {
            get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager; }
        }

        public static Autodesk.AutoCAD.DatabaseServices.Database Database
        {
            get { return Document.Database; }
        }

        public static CivilDocument CivilDoc
        {
            get { return Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument; }
        }

        /// <summary>
        /// Goes through CivilApplication directly rather than CivilDoc.
        /// </summary>
        public static LabelStyleCollection NoteLabelStyles
        {
            get { return Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.LabelStyles.GeneralNoteLabelStyles; }
        }

    }
}
