// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.IAcSmEnumComponent (see stubs/SheetSet).
namespace ACSMCOMPONENTS25Lib
{
    public interface IAcSmEnumComponent
    {
        /// <summary>The next component, or null at the end.</summary>
        IAcSmComponent Next();
    }
}
