// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Ellipse (see stubs/AutoCAD): the kind only; the stand-in's
// drawings hold no ellipses.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Ellipse : Curve
    {
    }
}
