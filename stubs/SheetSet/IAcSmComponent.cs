// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.IAcSmComponent (see stubs/SheetSet): a sheet or subset.
namespace ACSMCOMPONENTS25Lib
{
    public interface IAcSmComponent : IAcSmPersist
    {
        string GetTypeName();
        string GetName();
    }
}
