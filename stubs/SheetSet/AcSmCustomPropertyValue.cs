// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmCustomPropertyValue (see stubs/SheetSet): a custom property's value
// and flags; changing it needs the database locked.
namespace ACSMCOMPONENTS25Lib
{
    public class AcSmCustomPropertyValue
    {
        internal AcSmDatabase Database;
        private object value = "";
        private PropertyFlags flags = PropertyFlags.CUSTOM_SHEETSET_PROP;

        public object GetValue() => value;

        public void SetValue(object value)
        {
            Database?.CheckLocked();
            this.value = value ?? "";
        }

        public PropertyFlags GetFlags() => flags;

        public void SetFlags(PropertyFlags flags)
        {
            Database?.CheckLocked();
            this.flags = flags;
        }
    }
}
