/*
 * Static shortcuts to the running AutoCAD and Civil 3D session objects. Each getter reads the
 * active document when it is called rather than caching it, so the results follow document
 * switches. Editor, Database, InfoMessage and StartTransaction all go through Document, so they
 * need an open document.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Common;
using System;

using Autodesk.AutoCAD.EditorInput;

namespace PlaceBlockGroupCore
{
    public static class Active
    {

        public static Editor Editor
        {
            get { return Document.Editor; }
        }

        /// <summary>
        /// Appends a newline so that successive messages land on separate command-line lines.
        /// </summary>
        public static void InfoMessage(string msg)
        {
            Editor.WriteMessage(msg + Environment.NewLine);
        }

        public static Document Document
        {
            get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument; }
        }

        public static DocumentCollection DocumentManager
        {
            get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager; }
        }

        public static Database Database
        {
            get { return Document.Database; }
        }

        /// <summary>
        /// Each read starts a new transaction, which the caller owns and must commit or dispose.
        /// </summary>
        public static Transaction StartTransaction
        {
            get { return Database.TransactionManager.StartTransaction(); }
        }

        public static Autodesk.Civil.ApplicationServices.CivilDocument CivilDoc
        {
            get { return Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument; }
        }

        public static LabelStyleCollection NoteLabelStyles
        {
            get { return Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.LabelStyles.GeneralNoteLabelStyles; }
        }

    }
}
