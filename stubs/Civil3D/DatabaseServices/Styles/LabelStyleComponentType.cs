// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleComponentType (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public enum LabelStyleComponentType
    {
        Text,
        Line,
        Block,
        Tick,
        Direction,
        ReferenceText,
        TextForEach
    }
}
