// Stand-in for Civil 3D's Autodesk.Civil.Settings.Property<T> (see stubs/Civil3D): one setting's value.
namespace Autodesk.Civil.Settings
{
    public class Property<T>
    {
        internal Property(T value)
        {
            Value = value;
        }

        public T Value { get; set; }
    }
}
