// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmFileReference (see stubs/SheetSet).
namespace ACSMCOMPONENTS25Lib
{
    public class AcSmFileReference : IAcSmFileReference
    {
        private string fileName = "";

        public string GetFileName() => fileName;

        public void SetFileName(string fileName) => this.fileName = fileName ?? "";
    }
}
