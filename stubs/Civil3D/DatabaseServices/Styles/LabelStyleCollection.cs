// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleCollection (see stubs/Civil3D): the ids of the
// label styles of one kind. Styles added by name are kept in the drawing, in a dictionary of the named-objects dictionary.
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleCollection : List<ObjectId>
    {
        /// <summary>The stand-in's own: the drawing the styles are kept in, and the key of their dictionary there.</summary>
        internal Database Database { get; set; }
        internal string DictionaryName { get; set; }

        public bool Contains(string name)
        {
            Refresh();
            return Find(name) != ObjectId.Null;
        }

        /// <summary>Adds an empty style of that name; its id.</summary>
        public ObjectId Add(string name)
        {
            using (Transaction tr = Database.TransactionManager.StartTransaction())
            {
                var nod = (DBDictionary)tr.GetObject(Database.NamedObjectsDictionaryId, OpenMode.ForWrite);
                DBDictionary styles;
                if (nod.Contains(DictionaryName))
                    styles = (DBDictionary)tr.GetObject(nod.GetAt(DictionaryName), OpenMode.ForWrite);
                else
                {
                    styles = new DBDictionary();
                    nod.SetAt(DictionaryName, styles);
                    tr.AddNewlyCreatedDBObject(styles, true);
                }
                var style = new LabelStyle { Name = name };
                ObjectId id = styles.SetAt(name, style);
                tr.AddNewlyCreatedDBObject(style, true);
                tr.Commit();
                base.Add(id);
                return id;
            }
        }

        /// <summary>Takes in the styles the drawing holds (read from its file).</summary>
        private void Refresh()
        {
            if (Database == null) return;
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
            {
                var nod = (DBDictionary)tr.GetObject(Database.NamedObjectsDictionaryId, OpenMode.ForRead);
                if (nod.Contains(DictionaryName))
                    foreach (DBDictionaryEntry entry in (DBDictionary)tr.GetObject(nod.GetAt(DictionaryName), OpenMode.ForRead))
                        if (!base.Contains(entry.Value)) base.Add(entry.Value);
                tr.Commit();
            }
        }

        private ObjectId Find(string name)
        {
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
            {
                foreach (ObjectId id in this)
                    if (!id.IsErased && tr.GetObject(id, OpenMode.ForRead) is LabelStyle style && style.Name == name) return id;
                return ObjectId.Null;
            }
        }
    }
}
