// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.LineWeight (see stubs/AutoCAD): hundredths of a millimetre.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum LineWeight
    {
        ByLineWeightDefault = -3,
        ByBlock = -2,
        ByLayer = -1,
        LineWeight000 = 0,
        LineWeight025 = 25,
        LineWeight050 = 50,
        LineWeight100 = 100
    }
}
