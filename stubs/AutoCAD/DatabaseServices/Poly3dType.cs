// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Poly3dType (see stubs/AutoCAD); the stand-in keeps simple polylines.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum Poly3dType
    {
        SimplePoly = 0,
        QuadSplinePoly = 1,
        CubicSplinePoly = 2
    }
}
