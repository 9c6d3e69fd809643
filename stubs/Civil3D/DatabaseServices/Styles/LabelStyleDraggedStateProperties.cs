// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleDraggedStateProperties (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleDraggedStateProperties
    {
        public PropertyEnum<LabelContentDisplayType> DisplayType { get; } = new PropertyEnum<LabelContentDisplayType>();
    }
}
