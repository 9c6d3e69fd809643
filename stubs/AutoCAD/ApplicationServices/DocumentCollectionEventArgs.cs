// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class DocumentCollectionEventArgs : EventArgs
    {
        internal DocumentCollectionEventArgs(Document document)
        {
            Document = document;
        }

        public Document Document { get; }
    }
}
