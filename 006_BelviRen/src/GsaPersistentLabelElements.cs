/*
 * Keeps a flat list of persistent label records, each tagged with an element type, an element id
 * and a geometry id. Public per-type wrappers forward to private add, get and remove helpers,
 * which find a label by type plus element id. Geometry-id queries, bulk removal and id shifting
 * work on the same list. The file also holds a name/object collection that makes the protected
 * members of NameObjectCollectionBase public, and a small name/value/tag holder.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Linq;
using System.Collections.Generic;

namespace BelviRen
{
    [Serializable()]
    public class PersistentLabelPropertiesList
    {
        /// <summary>
        /// The only store for labels, kept in insertion order. A replaced label is removed and
        /// re-added, so it moves to the end.
        /// </summary>
        private List<PersistentLabelProperties> MyLabels = new List<PersistentLabelProperties>();

        /// <summary>
        /// The getter returns a new array each time, though its elements are the same label
        /// objects. The setter does not check for duplicates: two entries with the same type and
        /// element id can coexist, and lookups then see only the first of them.
        /// </summary>
        public PersistentLabelProperties[] Labels
        {
            get { return MyLabels.ToArray(); }
            set
            {
                MyLabels.Clear();
                MyLabels.AddRange(value);
            }
        }


        /// <summary>
        /// Returns null when the id is negative or no point label has it.
        /// </summary>
        public PersistentLabelProperties GetPointLabel(int id)
        {
            return GetLabel(id, PersistentLabelProperties.SrcElementTypeEnum.point);
        }

        public PersistentLabelProperties GetLinkLabel(int id)
        {
            return GetLabel(id, PersistentLabelProperties.SrcElementTypeEnum.link);
        }

        public PersistentLabelProperties GetShapeLabel(int id)
        {
            return GetLabel(id, PersistentLabelProperties.SrcElementTypeEnum.shape);
        }

        public PersistentLabelProperties GetPureLogicalLabel(int id)
        {
            return GetLabel(id, PersistentLabelProperties.SrcElementTypeEnum.pureLogical);
        }

        /// <summary>
        /// The result is a deferred query over the live list. Changing the list while enumerating
        /// it throws.
        /// </summary>
        public IEnumerable<PersistentLabelProperties> GetPointLabels(int GeomId)
        {
            return (GetLabels(GeomId, PersistentLabelProperties.SrcElementTypeEnum.point));
        }

        public IEnumerable<PersistentLabelProperties> GetLinkLabels(int GeomId)
        {
            return (GetLabels(GeomId, PersistentLabelProperties.SrcElementTypeEnum.link));
        }
        public IEnumerable<PersistentLabelProperties> GetShapeLabels(int GeomId)
        {
            return (GetLabels(GeomId, PersistentLabelProperties.SrcElementTypeEnum.shape));
        }
        public IEnumerable<PersistentLabelProperties> GetPureLogicalLabels(int GeomId)
        {
            return (GetLabels(GeomId, PersistentLabelProperties.SrcElementTypeEnum.pureLogical));
        }

        public IEnumerable<PersistentLabelProperties> GetNoteLabels()
        {
            // Uses -1 because AddNoteLabel stores every note with geometry id -1.
            return(GetLabels(-1, PersistentLabelProperties.SrcElementTypeEnum.note));
        }

        /// <summary>
        /// Does nothing when no label matches. If duplicates exist, only the first match is
        /// removed.
        /// </summary>
        public void RemovePointLabel(int id)
        {
            RemoveLabel(id, PersistentLabelProperties.SrcElementTypeEnum.point);
        }

        public void RemoveLinkLabel(int id)
        {
            RemoveLabel(id, PersistentLabelProperties.SrcElementTypeEnum.link);
        }
        public void RemoveShapeLabel(int id)
        {
            RemoveLabel(id, PersistentLabelProperties.SrcElementTypeEnum.shape);
        }
        public void RemovePureLogicalLabel(int id)
        {
            RemoveLabel(id, PersistentLabelProperties.SrcElementTypeEnum.pureLogical);
        }



        private void RemoveLabel(int id, PersistentLabelProperties.SrcElementTypeEnum LabelType)
        {
            PersistentLabelProperties item = GetLabel(id, LabelType);
            if (item != null)
            {
                MyLabels.Remove(item);
            }
        }

        public void AddPointLabel(int id, int GeomId, PersistentLabelProperties label)
        {
            AddLabel(id, GeomId, label, PersistentLabelProperties.SrcElementTypeEnum.point);
        }
        public void AddLinkLabel(int id, int GeomId, PersistentLabelProperties label)
        {
            AddLabel(id, GeomId, label, PersistentLabelProperties.SrcElementTypeEnum.link);
        }
        public void AddShapeLabel(int id, int GeomId, PersistentLabelProperties label)
        {
            AddLabel(id, GeomId, label, PersistentLabelProperties.SrcElementTypeEnum.shape);
        }
        /// <summary>
        /// The element id is set equal to the geometry id, and ShiftGeometryIds keeps the two equal
        /// for this type.
        /// </summary>
        public void AddPureLogicalLabel(int GeomId, PersistentLabelProperties label)
        {
            AddLabel(GeomId, GeomId, label, PersistentLabelProperties.SrcElementTypeEnum.pureLogical);
        }
        public void AddNoteLabel(PersistentLabelProperties label)
        {
            // Passing -1 relies on the note exception in AddLabel. GetLabel returns null for -1,
            // so notes never replace one another: each call appends a new one.
            AddLabel(-1, -1, label, PersistentLabelProperties.SrcElementTypeEnum.note);
        }


        /// <summary>
        /// Overwrites the caller's label with the source fields, so the passed instance is changed
        /// in place. Only a non-negative id, or a note, is stored. At most one label is kept per id and type:
        /// an older one is replaced.
        /// </summary>
        private void AddLabel(int id, int GeomId, PersistentLabelProperties label, PersistentLabelProperties.SrcElementTypeEnum LabelType)
        {
            label.SrcElementId = id;
            label.SrcGeomId = GeomId;
            label.SrcElementType = LabelType;
            // Null comments are treated as blank here. Any non-blank comments on a replaced label
            // carry over to the new one when its own comments are blank.
            label.Comments = label.Comments ?? string.Empty;

            // A label with a negative id of any other type still has its fields overwritten but is
            // not stored. Example: AddPointLabel(-1, 5, l) sets l.SrcElementId to -1 and adds
            // nothing.
            if (id >= 0 || LabelType == PersistentLabelProperties.SrcElementTypeEnum.note)
            {
                PersistentLabelProperties existingLabel = GetLabel(id, LabelType);

                if (existingLabel != null)
                {
                    MyLabels.Remove(existingLabel);

                    // Example: new comments "  " and old comments "x" give the stored label "x".
                    // If the new label has "y", it keeps "y".
                    if (label.Comments.Trim() == string.Empty && (existingLabel.Comments).Trim() != string.Empty)
                    {
                        label.Comments = existingLabel.Comments;
                    }
                }


                MyLabels.Add(label);
            }
        }
        /// <summary>
        /// Matches every type, so a call with -1 also removes all notes. ToArray takes a snapshot
        /// first, because removing items while the Where query is enumerating would throw.
        /// </summary>
        public void RemoveLabels(int GeomId)
        {
            IEnumerable<PersistentLabelProperties> items = MyLabels.Where(l => l.SrcGeomId == GeomId);
            foreach (PersistentLabelProperties item in items.ToArray())
            {
                MyLabels.Remove(item);
            }
        }

        /// <summary>
        /// Example: with StartAt 3 and delta 2, geometry ids 3 and 7 become 5 and 9, while 2 is
        /// left alone. A StartAt of -1 or lower also shifts notes.
        /// </summary>
        public void ShiftGeometryIds(int StartAt, int delta)
        {
            IEnumerable<PersistentLabelProperties> items = MyLabels.Where(l => l.SrcGeomId >= StartAt);
            foreach (PersistentLabelProperties item in items.ToArray())
            {
                item.SrcGeomId += delta;
                if (item.SrcElementType == PersistentLabelProperties.SrcElementTypeEnum.pureLogical)
                {
                    item.SrcElementId = item.SrcGeomId;
                }
            }
        }

        /// <summary>
        /// Only non-negative ids are looked up. When several labels match, the first in list order
        /// wins.
        /// </summary>
        private PersistentLabelProperties GetLabel(int id,
            PersistentLabelProperties.SrcElementTypeEnum LabelType)
        {
            PersistentLabelProperties retValue = null;

            if (id >= 0)
            {
                IEnumerable<PersistentLabelProperties> items = MyLabels.Where
                    (l => l.SrcElementType == LabelType && l.SrcElementId == id);

                if(items != null && items.Count()>0)
                {
                    retValue = items.First();
                }
            }

            return retValue;
        }

        /// <summary>
        /// Like the per-type wrappers, this returns a deferred query over the live list.
        /// </summary>
        public IEnumerable<PersistentLabelProperties> GetLabels(int GeomId, 
            PersistentLabelProperties.SrcElementTypeEnum LabelType)
        {

            IEnumerable<PersistentLabelProperties> items = MyLabels.Where
                (l => l.SrcElementType == LabelType && l.SrcGeomId == GeomId);

            return items;
        }

        /// <summary>
        /// Returns all labels of the type, whatever their geometry id.
        /// </summary>
        public IEnumerable<PersistentLabelProperties> GetLabels(
            PersistentLabelProperties.SrcElementTypeEnum LabelType)
        {

            IEnumerable<PersistentLabelProperties> items = MyLabels.Where
                (l => l.SrcElementType == LabelType);

            return items;
        }

        public void Clear()
        {
            MyLabels.Clear();
        }

        /// <summary>
        /// The add helpers always set a defined type, so undefined entries can only come from the
        /// Labels setter or from later edits to a stored label object.
        /// </summary>
        public void PurgeUndefined()
        {
            IEnumerable<PersistentLabelProperties> items = MyLabels.Where
                (l => l.SrcElementType == PersistentLabelProperties.SrcElementTypeEnum.undefined);

            foreach (var item in items.ToArray())
            {
                MyLabels.Remove(item);
            }
        }
    }


    /// <summary>
    /// Exposes keyed and indexed access to NameObjectCollectionBase. Keys may repeat, since the
    /// base class allows duplicate keys.
    /// </summary>
    [Serializable()]
    public class NameObjectCollection : NameObjectCollectionBase
    {
        /// <summary>
        /// A scratch entry reused by Item(int). DictionaryEntry is a struct, so each return hands
        /// the caller its own copy.
        /// </summary>
        private DictionaryEntry _de = new DictionaryEntry();

        public NameObjectCollection()
            : base()
        { }

        /// <summary>
        /// Every key must be a string, or the cast throws. The read-only flag is set only after the
        /// copy, because the base class rejects adds once it is read-only.
        /// </summary>
        public NameObjectCollection(IDictionary d, bool bReadOnly)
        {
            foreach (DictionaryEntry de in d)
                BaseAdd((string)de.Key, de.Value);

            this.IsReadOnly = bReadOnly;
        }


        public DictionaryEntry Item(int index)
        {
            _de.Key = BaseGetKey(index);
            _de.Value = BaseGet(index);
            return _de;
        }


        /// <summary>
        /// Returns the value of the first entry with this key, or null if there is none.
        /// </summary>
        public object Item(string key)
        {
            return BaseGet(key);
        }
        /// <summary>
        /// Overwrites the first entry with this key, or adds a new entry when the key is absent.
        /// </summary>
        public void Item(string key, object value)
        {
            BaseSet(key, value);
        }

        public string[] AllKeys { get { return BaseGetAllKeys(); } }

        public Array AllValues { get { return BaseGetAllValues(); } }

        /// <summary>
        /// Succeeds only when every value is a string or null.
        /// </summary>
        public string[] AllStringValues
        {
            get { return (string[])BaseGetAllValues(typeof(string)); }
        }

        public bool HasKeys { get { return BaseHasKeys(); } }


        public void Add(string key, object value)
        {
            BaseAdd(key, value);
        }


        /// <summary>
        /// Removes every entry with this key, not just the first.
        /// </summary>
        public void Remove(string key)
        {
            BaseRemove(key);
        }

        public void Remove(int index)
        {
            BaseRemoveAt(index);
        }

        public void Clear()
        {
            BaseClear();
        }
    }

    public class NameValuePair
    {
        /// <summary>
        /// Name starts as an empty string, not null. The other constructors chain through here,
        /// then overwrite the fields they are given.
        /// </summary>
        public NameValuePair()
        {
            Tag = null;
            Value = null;
            Name = string.Empty;
        }

        public NameValuePair(string name, object value) : this()
        {
            Name = name;
            Value = value;
        }

        public NameValuePair(string name, object value, object tag) : this(name, value)
        {
            Tag = tag;
        }

        public string Name
        {
            get;
            set;
        }

        public Object Value
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the same object that Value holds; no copy is made.
        /// </summary>
        public object GetValueRef()
        {
            return this.Value;
        }

        public Object Tag
        {
            get;
            set;
        }

        public object GetTagRef()
        {
            return this.Tag;
        }
    }

}
