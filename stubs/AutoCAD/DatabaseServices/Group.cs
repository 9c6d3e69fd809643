// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Group (see stubs/AutoCAD): a named set of entities, kept in the
// ACAD_GROUP dictionary; the drawing file keeps its entities as handles.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Group : DBObject
    {
        private List<ObjectId> entities = new List<ObjectId>();

        public Group() { }

        public Group(string grpDesc, bool selectable)
        {
            Description = grpDesc;
            Selectable = selectable;
        }

        public string Description { get; set; } = "";
        public bool Selectable { get; set; } = true;
        public int NumEntities => entities.Count;

        public ObjectId[] GetAllEntityIds() => entities.ToArray();

        public void InsertAt(int index, ObjectIdCollection ids)
        {
            if (index < 0 || index > entities.Count) throw new Runtime.Exception(ErrorStatus.InvalidIndex);
            entities.InsertRange(index, ids);
        }

        public void Append(ObjectId id) => entities.Add(id);

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("description", Description);
            if (!Selectable) filer.Write("selectable", false);
            filer.Write("entities", string.Join(" ", entities.Select(id => id.Handle.ToString())));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Description = filer.ReadString("description", "");
            Selectable = filer.ReadBool("selectable", true);
            entities = filer.ReadString("entities", "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(h => Database.GetObjectId(false, new Handle(Convert.ToInt64(h, 16)), 0)).ToList();
        }
    }
}
