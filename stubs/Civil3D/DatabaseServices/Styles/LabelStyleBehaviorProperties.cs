// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleBehaviorProperties (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleBehaviorProperties
    {
        public PropertyEnum<OrientationReferenceType> OrientationReference { get; } = new PropertyEnum<OrientationReferenceType>();
    }
}
