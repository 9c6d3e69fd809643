// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Intersect (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum Intersect
    {
        OnBothOperands = 0,
        ExtendThis = 1,
        ExtendArgument = 2,
        ExtendBoth = 3
    }
}
