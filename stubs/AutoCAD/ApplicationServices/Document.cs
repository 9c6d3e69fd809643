// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.Document (see stubs/AutoCAD): a drawing open in the session.
using System.Collections;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public sealed class Document
    {
        internal Document(Database database, string name)
        {
            Database = database;
            Name = name;
            Editor = new Editor(this);
        }

        public Database Database { get; }
        public Editor Editor { get; }
        public GraphicsSystem.Manager GraphicsManager { get; } = new GraphicsSystem.Manager();
        public TransactionManager TransactionManager => (TransactionManager)Database.TransactionManager;
        public bool IsReadOnly => false;

        /// <summary>The stand-in's documents are always open for writing.</summary>
        public void UpgradeDocOpen() { }
        public Hashtable UserData { get; } = new Hashtable();

        /// <summary>The drawing's full path, or DrawingN.dwg before it is saved.</summary>
        public string Name { get; internal set; }

        public event CommandEventHandler CommandWillStart;
        public event CommandEventHandler CommandEnded;
        public event CommandEventHandler CommandFailed;
        public event CommandEventHandler CommandCancelled;

        /// <summary>Raised before the document closes; a handler may veto the close, which then raises CloseAborted.</summary>
        public event DocumentBeginCloseEventHandler BeginDocumentClose;
        public event System.EventHandler CloseAborted;

        /// <summary>Whether the close may go ahead (no handler vetoed it).</summary>
        internal bool OnBeginClose()
        {
            var args = new DocumentBeginCloseEventArgs();
            BeginDocumentClose?.Invoke(this, args);
            if (args.Vetoed) CloseAborted?.Invoke(this, System.EventArgs.Empty);
            return !args.Vetoed;
        }

        public DocumentLock LockDocument() => new DocumentLock();

        public DocumentLock LockDocument(DocumentLockMode lockMode, string globalCommandName, string localCommandName, bool promptIfFails) => new DocumentLock();

        /// <summary>Queues the text to run once the current command ends, as if typed (space or newline ends each item).</summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) =>
            StandIn.CommandLine.Queue(command);

        internal void OnCommand(string name, string stage)
        {
            var e = new CommandEventArgs(name.ToUpperInvariant());
            switch (stage)
            {
                case "WillStart": CommandWillStart?.Invoke(this, e); break;
                case "Ended": CommandEnded?.Invoke(this, e); break;
                case "Failed": CommandFailed?.Invoke(this, e); break;
                default: CommandCancelled?.Invoke(this, e); break;
            }
        }
    }
}
