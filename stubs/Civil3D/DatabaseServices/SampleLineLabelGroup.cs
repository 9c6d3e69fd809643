// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SampleLineLabelGroup (see stubs/Civil3D): the labels of a sample
// line group's lines, in one label style. In the drawing file: <SampleLineLabelGroup group="hex" style="hex"/>.
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class SampleLineLabelGroup : Entity
    {
        private string group = "", style = "";

        public static ObjectIdCollection Create(ObjectId sampleLineGroupId, ObjectId labelStyleId)
        {
            var labels = new SampleLineLabelGroup { group = sampleLineGroupId.Handle.ToString(), style = labelStyleId.IsNull ? "" : labelStyleId.Handle.ToString() };
            var table = (BlockTable)sampleLineGroupId.Database.BlockTableId.GetObject(OpenMode.ForRead);
            ((BlockTableRecord)table[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForWrite)).AppendEntity(labels);
            return new ObjectIdCollection(new[] { labels.ObjectId });
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("group", group);
            filer.Write("style", style);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            group = filer.ReadString("group", "");
            style = filer.ReadString("style", "");
        }
    }
}
