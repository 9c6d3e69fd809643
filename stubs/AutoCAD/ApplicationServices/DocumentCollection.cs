// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentCollection (see stubs/AutoCAD): the open drawings.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public sealed class DocumentCollection : IEnumerable
    {
        private readonly List<Document> documents = new List<Document>();
        private int untitled;

        internal DocumentCollection() { }

        public Document MdiActiveDocument { get; set; }

        /// <summary>The document that has the focus: the active one.</summary>
        public Document CurrentDocument => MdiActiveDocument;
        public int Count => documents.Count;

        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentActivated;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
        public event DocumentCollectionEventHandler DocumentToBeDeactivated;

        public IEnumerator GetEnumerator() => documents.GetEnumerator();

        /// <summary>A new drawing (the template is not read: the stand-in's default drawing is used).</summary>
        internal Document New()
        {
            return Added(new Document(new Database(true, false), "Drawing" + ++untitled + ".dwg"));
        }

        internal Document Open(string fileName)
        {
            var db = new Database(false, false);
            db.ReadDwgFile(fileName, FileShare.Read, false, null);
            return Added(new Document(db, db.Filename));
        }

        internal void Close(Document document)
        {
            if (!document.OnBeginClose()) return;
            DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(document));
            documents.Remove(document);
            if (MdiActiveDocument == document) Activate(documents.Count == 0 ? null : documents[documents.Count - 1]);
        }

        private Document Added(Document document)
        {
            documents.Add(document);
            // the new drawing is current (active, working database) while DocumentCreated runs, then activation is told
            MdiActiveDocument = document;
            HostApplicationServices.WorkingDatabase = document.Database;
            // a handler that throws is reported and the others still run, as AutoCAD's unhandled-exception box lets the
            // session go on
            foreach (DocumentCollectionEventHandler handler in DocumentCreated?.GetInvocationList() ?? new System.Delegate[0])
            {
                try
                {
                    handler(this, new DocumentCollectionEventArgs(document));
                }
                catch (System.Exception e)
                {
                    StandIn.CommandLine.Write("\n[Unhandled exception in a DocumentCreated handler] " + e.GetType().Name + ": " + e.Message);
                }
            }
            Activate(document);
            return document;
        }

        private void Activate(Document document)
        {
            if (MdiActiveDocument != null && MdiActiveDocument != document)
                DocumentToBeDeactivated?.Invoke(this, new DocumentCollectionEventArgs(MdiActiveDocument));
            MdiActiveDocument = document;
            HostApplicationServices.WorkingDatabase = document?.Database;
            if (document != null) DocumentActivated?.Invoke(this, new DocumentCollectionEventArgs(document));
        }
    
        /// <summary>The document of the drawing; a side database has none (null), as in AutoCAD.</summary>
        public Document GetDocument(Database db)
        {
            foreach (Document doc in documents)
                if (doc.Database == db) return doc;
            return null;
        }

    }
}
