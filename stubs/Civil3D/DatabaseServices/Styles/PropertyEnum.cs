// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.PropertyEnum (see stubs/Civil3D): a style property
// holding one value of an enumeration.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class PropertyEnum<T> where T : struct
    {
        public T Value { get; set; }
    }
}
