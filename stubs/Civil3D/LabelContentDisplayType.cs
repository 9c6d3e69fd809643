// Stand-in for Civil 3D's Autodesk.Civil.LabelContentDisplayType (see stubs/Civil3D).
namespace Autodesk.Civil
{
    public enum LabelContentDisplayType
    {
        AsComposed,
        StackedText
    }
}
