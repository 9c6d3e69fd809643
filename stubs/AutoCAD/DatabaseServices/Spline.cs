// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Spline (see stubs/AutoCAD): the kind only; the stand-in's
// drawings hold no splines.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Spline : Curve
    {
    }
}
