// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DrawOrderTable (see stubs/AutoCAD): the drawing order of a
// block's entities, which is the order the block table record keeps them in (and LIST and REGEN show).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DrawOrderTable : DBObject
    {
        private readonly BlockTableRecord block;

        public DrawOrderTable() { }

        internal DrawOrderTable(BlockTableRecord block)
        {
            this.block = block;
        }

        public void MoveToBottom(ObjectIdCollection collection) => block?.MoveEntities(collection, true);

        public void MoveToTop(ObjectIdCollection collection) => block?.MoveEntities(collection, false);
    }
}
