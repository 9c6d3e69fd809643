// Stand-in for Civil 3D's Autodesk.Civil.PointNotOnEntityException (see stubs/Civil3D): a point outside the object asked
// about (a surface's elevation off the surface). It derives from AutoCAD's exception, so callers catching that catch it too.
namespace Autodesk.Civil
{
    public class PointNotOnEntityException : Autodesk.AutoCAD.Runtime.Exception
    {
        public PointNotOnEntityException(string message) : base(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, message) { }
    }
}
