// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SectionView (see stubs/Civil3D): the grid a sample line's section
// is drawn in; its lower left corner stands at Location for offset OffsetMin and elevation ElevationMin, elevations
// stretched by its style's vertical exaggeration. In the drawing file:
// <SectionView sampleLine="hex" style="hex" location="x,y" offsetMin="-50" elevationMin="90"/>.
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class SectionView : Entity
    {
        private string sampleLine = "", style = "";

        public Point3d Location { get; set; }
        public double OffsetMin { get; set; }
        public double ElevationMin { get; set; }
        public ObjectId SampleLineId => Refs.Find(Database, sampleLine);
        public ObjectId StyleId => Refs.Find(Database, style);

        /// <summary>The drawing point of an offset and elevation of the section.</summary>
        public void FindXYAtOffsetAndElevation(double offset, double elevation, ref double x, ref double y)
        {
            double exaggeration = StyleId.IsNull ? 1 : ((Styles.SectionViewStyle)StyleId.GetObject(OpenMode.ForRead)).GraphStyle.VerticalExaggeration;
            x = Location.X + offset - OffsetMin;
            y = Location.Y + (elevation - ElevationMin) * exaggeration;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("sampleLine", sampleLine);
            if (style != "") filer.Write("style", style);
            filer.Write("location", Location);
            filer.Write("offsetMin", OffsetMin);
            filer.Write("elevationMin", ElevationMin);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            sampleLine = filer.ReadString("sampleLine", "");
            style = filer.ReadString("style", "");
            Location = filer.ReadPoint3d("location");
            OffsetMin = filer.ReadDouble("offsetMin");
            ElevationMin = filer.ReadDouble("elevationMin");
        }
    }
}
