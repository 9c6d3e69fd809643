// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SampleLineGroup (see stubs/Civil3D): a named group of sample lines
// on an alignment, and which of the drawing's TIN surfaces its sections sample, with what section style. In the drawing
// file: <SampleLineGroup name="..." alignment="hex"><source surface="hex" sampled="true" style="hex"/></SampleLineGroup>.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class SampleLineGroup : Entity
    {
        private string alignment = "";
        internal readonly Dictionary<string, KeyValuePair<bool, string>> Sources = new Dictionary<string, KeyValuePair<bool, string>>();

        public string Name { get; set; } = "";

        public ObjectId AlignmentId => Refs.Find(Database, alignment);

        /// <summary>A new group on the alignment, in the alignment's drawing.</summary>
        public static ObjectId Create(string groupName, ObjectId alignmentId)
        {
            Database db = alignmentId.Database;
            var group = new SampleLineGroup { Name = groupName, alignment = alignmentId.Handle.ToString() };
            var table = (BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead);
            ((BlockTableRecord)table[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForWrite)).AppendEntity(group);
            return group.ObjectId;
        }

        public ObjectIdCollection GetSampleLineIds() =>
            new ObjectIdCollection(Refs.ModelSpace<SampleLine>(Database).Where(l => l.GroupId == ObjectId).Select(l => l.ObjectId).ToArray());

        /// <summary>One source a TIN surface of the drawing.</summary>
        public SectionSourceCollection GetSectionSources()
        {
            var sources = new SectionSourceCollection();
            sources.AddRange(Refs.ModelSpace<TinSurface>(Database).Select(s => new SectionSource(this, s)));
            return sources;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("alignment", alignment);
            foreach (KeyValuePair<string, KeyValuePair<bool, string>> s in Sources)
                filer.Element.Add(new XElement("source", new XAttribute("surface", s.Key), new XAttribute("sampled", s.Value.Key ? "true" : "false"), new XAttribute("style", s.Value.Value)));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            alignment = filer.ReadString("alignment", "");
            Sources.Clear();
            foreach (XElement s in filer.Element.Elements("source"))
                Sources[(string)s.Attribute("surface")] = new KeyValuePair<bool, string>((string)s.Attribute("sampled") == "true", (string)s.Attribute("style") ?? "");
        }
    }
}
