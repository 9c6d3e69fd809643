// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.AnnotationScale (see stubs/AutoCAD): a scale, paper units to
// drawing units.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class AnnotationScale : ObjectContext
    {
        public double PaperUnits { get; set; } = 1;
        public double DrawingUnits { get; set; } = 1;
        public double Scale => PaperUnits / DrawingUnits;
    }
}
