// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Group (see stubs/AutoCAD): a named set of entities, kept in the
// drawing's ACAD_GROUP dictionary. In the drawing file: <Group description="..." selectable="true" entities="1F 20"/>.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Group : DBObject
    {
        private readonly List<ObjectId> entities = new List<ObjectId>();
        private string[] pendingHandles = new string[0];

        public Group() { }

        public Group(string grpDesc, bool selectable)
        {
            Description = grpDesc;
            Selectable = selectable;
        }

        public string Description { get; set; } = "";

        /// <summary>The group's key in the group dictionary.</summary>
        public string Name
        {
            get
            {
                if (OwnerId.Target is DBDictionary groups)
                    foreach (DBDictionaryEntry entry in groups)
                        if (entry.Value == ObjectId) return entry.Key;
                return "";
            }
        }
        public bool Selectable { get; set; } = true;
        public int NumEntities => GetAllEntityIds().Length;

        public void InsertAt(int index, ObjectIdCollection ids) => entities.InsertRange(index, ids.Cast<ObjectId>());

        public void Append(ObjectId id) => entities.Add(id);

        public void Append(ObjectIdCollection ids) => entities.AddRange(ids.Cast<ObjectId>());

        public ObjectId[] GetAllEntityIds()
        {
            if (pendingHandles.Length > 0 && Database != null)
            {
                foreach (string h in pendingHandles)
                    if (Database.TryGetObjectId(new Handle(long.Parse(h, NumberStyles.HexNumber)), out ObjectId id)) entities.Add(id);
                pendingHandles = new string[0];
            }
            return entities.Where(id => !id.IsErased).ToArray();
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("description", Description);
            filer.Write("selectable", Selectable);
            filer.Write("entities", string.Join(" ", GetAllEntityIds().Select(id => id.Handle.ToString())));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Description = filer.ReadString("description", "");
            Selectable = filer.ReadBool("selectable", true);
            entities.Clear();
            pendingHandles = filer.ReadString("entities", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries);
        }
    }
}
