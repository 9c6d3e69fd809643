// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Layout (see stubs/AutoCAD): a paper-space layout, an entry of the
// layout dictionary, naming the paper-space block that holds its viewports. In a drawing file:
// <Layout key="Sheet" name="Sheet" tab="1" block="*Paper_Space" /> inside <DBDictionary key="ACAD_LAYOUT">.
using System.Linq;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Layout : DBObject
    {
        public string LayoutName { get; set; } = "";
        public int TabOrder { get; set; }
        public ObjectId BlockTableRecordId { get; set; }
        public bool ModelType => BlockTableRecordId.Target is BlockTableRecord space && space.Name == BlockTableRecord.ModelSpace;

        /// <summary>The viewports on the layout in drawing order (in AutoCAD the first is the paper-space view itself).</summary>
        public ObjectIdCollection GetViewports() =>
            new ObjectIdCollection(((BlockTableRecord)BlockTableRecordId.Target).Cast<ObjectId>().Where(id => id.Target is Viewport));

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", LayoutName);
            filer.Write("tab", TabOrder);
            filer.Write("block", ((SymbolTableRecord)BlockTableRecordId.Target).Name);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            LayoutName = filer.ReadString("name", "");
            TabOrder = filer.ReadInt("tab");
            BlockTableRecordId = Database.Table<BlockTable>(Database.BlockTableId)[filer.ReadString("block", BlockTableRecord.PaperSpace)];
        }
    }
}
