// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.PropertyTextStyle (see stubs/Civil3D): a style's text
// style name.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class PropertyTextStyle
    {
        public string Value { get; set; } = "Standard";
    }
}
