// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.PropertyLayer (see stubs/Civil3D): a style's layer name.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class PropertyLayer
    {
        public string Value { get; set; } = "0";
    }
}
