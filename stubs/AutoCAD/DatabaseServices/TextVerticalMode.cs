// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.TextVerticalMode (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum TextVerticalMode
    {
        TextBase = 0,
        TextBottom = 1,
        TextVerticalMid = 2,
        TextTop = 3
    }
}
