// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.IAcSmPersist (see stubs/SheetSet): an object of a sheet set database.
namespace ACSMCOMPONENTS25Lib
{
    public interface IAcSmPersist
    {
        AcSmDatabase GetDatabase();
    }
}
