// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DBObject (see stubs/AutoCAD): identity (id, handle, owner),
// XData, the extension dictionary and erasing. Each kind keeps its own fields in WriteTo/ReadFrom, which serve the drawing
// file, transaction rollback and the host's LIST alike.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class DBObject : Drawable
    {
        private List<TypedValue> xdata = new List<TypedValue>();

        public Database Database { get; internal set; }
        internal long HandleValue { get; set; }

        public ObjectId ObjectId => Database == null ? ObjectId.Null : new ObjectId(this);
        public Handle Handle => new Handle(HandleValue);
        public ObjectId Id => ObjectId;
        public ObjectId OwnerId { get; internal set; }
        public ObjectId ExtensionDictionary { get; internal set; }
        public bool IsErased { get; internal set; }
        public bool IsNewObject => Database == null;
        public bool IsWriteEnabled => true;
        public bool IsReadEnabled => true;

        public void UpgradeOpen() { }
        public void DowngradeOpen() { }

        /// <summary>Whether the top transaction has changed the object; throws once the object has left its database.</summary>
        public bool IsModified => Database == null ? throw new Runtime.Exception(ErrorStatus.WasErased) :
            Database.TransactionManager.TopTransaction?.Modified(this) ?? false;

        public void Erase() => Erase(true);

        public void Erase(bool erasing)
        {
            if (Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            bool changed = IsErased != erasing;
            IsErased = erasing;
            if (changed) Erased?.Invoke(this, new ObjectErasedEventArgs(this, erasing));
        }

        /// <summary>Raised when a transaction that changed the object is committed.</summary>
        public event EventHandler Modified;

        public event ObjectErasedEventHandler Erased;

        /// <summary>Raised when a transaction that changed the object is aborted (its changes undone).</summary>
        public event EventHandler ModifyUndone;

        internal void OnModified() => Modified?.Invoke(this, EventArgs.Empty);

        internal void OnModifyUndone() => ModifyUndone?.Invoke(this, EventArgs.Empty);

        /// <summary>All XData; setting it replaces the data of each application it names (a lone 1001 removes that application's; null changes nothing).</summary>
        public ResultBuffer XData
        {
            get => xdata.Count == 0 ? null : new ResultBuffer(xdata.ToArray());
            set
            {
                if (value == null) return;
                foreach (List<TypedValue> group in Groups(value.AsArray()))
                {
                    string app = (string)group[0].Value;
                    if (Database != null && !Database.HasRegApp(app)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "RegApp not registered: " + app);
                    List<List<TypedValue>> groups = Groups(xdata.ToArray());
                    groups.RemoveAll(g => string.Equals((string)g[0].Value, app, StringComparison.OrdinalIgnoreCase));
                    if (group.Count > 1) groups.Add(group);
                    xdata = groups.SelectMany(g => g).ToList();
                }
            }
        }

        public ResultBuffer GetXDataForApplication(string applicationName)
        {
            List<TypedValue> group = Groups(xdata.ToArray())
                .FirstOrDefault(g => string.Equals((string)g[0].Value, applicationName, StringComparison.OrdinalIgnoreCase));
            return group == null ? null : new ResultBuffer(group.ToArray());
        }

        private static List<List<TypedValue>> Groups(TypedValue[] values)
        {
            var groups = new List<List<TypedValue>>();
            foreach (TypedValue v in values)
            {
                if (v.TypeCode == (short)DxfCode.ExtendedDataRegAppName) groups.Add(new List<TypedValue>());
                if (groups.Count == 0) throw new Runtime.Exception(ErrorStatus.BadDxfSequence, "XData must start with a 1001 application name");
                groups[groups.Count - 1].Add(v);
            }
            return groups;
        }

        public void CreateExtensionDictionary()
        {
            if (!ExtensionDictionary.IsNull) return;
            if (Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            var dictionary = new DBDictionary();
            Database.AddObject(dictionary, this);
            ExtensionDictionary = dictionary.ObjectId;
        }

        /// <summary>The stand-in's persistence: writes this object's own fields (not its handle or owned objects).</summary>
        protected internal virtual void WriteTo(DrawingFiler filer)
        {
            foreach (List<TypedValue> group in Groups(xdata.ToArray()))
            {
                var element = new XElement("xdata", new XAttribute("app", (string)group[0].Value));
                foreach (TypedValue v in group.Skip(1))
                    element.Add(new XElement("value", new XAttribute("code", v.TypeCode), DxfValue.Format(v)));
                filer.Element.Add(element);
            }
        }

        /// <summary>Reads back what WriteTo wrote; every field not written gets its default.</summary>
        protected internal virtual void ReadFrom(DrawingFiler filer)
        {
            xdata = new List<TypedValue>();
            foreach (XElement element in filer.Element.Elements("xdata"))
            {
                xdata.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, (string)element.Attribute("app")));
                foreach (XElement v in element.Elements("value"))
                    xdata.Add(DxfValue.Parse((int)v.Attribute("code"), v.Value, Database));
            }
        }

        /// <summary>The objects this one owns (table records, entities, dictionary entries with their keys).</summary>
        internal virtual IEnumerable<KeyValuePair<string, DBObject>> Owned() => Enumerable.Empty<KeyValuePair<string, DBObject>>();

        /// <summary>Takes over an object read from the drawing file or created by a command (key for dictionaries).</summary>
        internal virtual void Own(string key, DBObject child) =>
            throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + " owns no objects");

        /// <summary>Lets go of an owned object (a rolled-back creation).</summary>
        internal virtual void Disown(DBObject child) { }
    }
}
