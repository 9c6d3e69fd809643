// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.SectionViewStyle (see stubs/Civil3D): a section view's
// style (see StyleBase), with its graph's vertical exaggeration: <SectionViewStyle key="3" name="..." verticalExaggeration="10"/>.
using StandIn;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class SectionViewStyle : StyleBase
    {
        public GraphStyle GraphStyle { get; } = new GraphStyle();

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("verticalExaggeration", GraphStyle.VerticalExaggeration);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            GraphStyle.VerticalExaggeration = filer.Has("verticalExaggeration") ? filer.ReadDouble("verticalExaggeration") : 1;
        }
    }
}
