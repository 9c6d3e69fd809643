// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Poly2dType (see stubs/AutoCAD); the stand-in keeps simple polylines.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum Poly2dType
    {
        SimplePoly = 0,
        FitCurvePoly = 1,
        QuadSplinePoly = 2,
        CubicSplinePoly = 3
    }
}
