/*
 * Gives static shortcuts to the AutoCAD and Civil 3D objects of whichever drawing is active when
 * each property is read. Nothing is cached, so results follow a switch of drawing. When no
 * document is active, Document is null and Editor, Database and InfoMessage throw a
 * NullReferenceException.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.AutoCAD.EditorInput;

namespace Common
{
    public static class Active
    {
        public static Editor Editor { get { return Document.Editor; } }
        /// <summary>
        /// Writes msg to the active command line followed by a newline, so successive messages land
        /// on separate lines.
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
        /// General note label styles of the active Civil 3D document, reached through
        /// CivilApplication directly rather than through CivilDoc.
        /// </summary>
        public static LabelStyleCollection NoteLabelStyles
        {
            get { return Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.LabelStyles.GeneralNoteLabelStyles; }
        }
    }
}
