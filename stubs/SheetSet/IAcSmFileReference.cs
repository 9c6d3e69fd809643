// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.IAcSmFileReference (see stubs/SheetSet): a file or folder name.
namespace ACSMCOMPONENTS25Lib
{
    public interface IAcSmFileReference
    {
        string GetFileName();
        void SetFileName(string fileName);
    }
}
