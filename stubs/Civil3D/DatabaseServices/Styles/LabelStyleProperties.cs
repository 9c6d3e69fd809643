// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleProperties (see stubs/Civil3D): the groups
// of a label style's properties that parts set.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleProperties
    {
        public LabelStyleBehaviorProperties Behavior { get; } = new LabelStyleBehaviorProperties();
        public LabelStyleDraggedStateProperties DraggedStateComponents { get; } = new LabelStyleDraggedStateProperties();
        public LabelStyleLabelProperties Label { get; } = new LabelStyleLabelProperties();
    }
}
