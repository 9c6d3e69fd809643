// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum TextHorizontalMode
    {
        TextLeft = 0,
        TextCenter = 1,
        TextRight = 2,
        TextAlign = 3,
        TextMid = 4,
        TextFit = 5
    }
}
