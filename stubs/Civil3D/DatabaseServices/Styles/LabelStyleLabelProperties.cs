// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleLabelProperties (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleLabelProperties
    {
        public PropertyLayer Layer { get; } = new PropertyLayer();
        public PropertyTextStyle TextStyle { get; } = new PropertyTextStyle();
    }
}
