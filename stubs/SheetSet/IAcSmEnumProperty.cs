// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.IAcSmEnumProperty (see stubs/SheetSet).
namespace ACSMCOMPONENTS25Lib
{
    public interface IAcSmEnumProperty
    {
        /// <summary>The next property's name and value; both null at the end.</summary>
        void Next(out string propName, out AcSmCustomPropertyValue ppValue);
    }
}
