// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmAcDbLayoutReference (see stubs/SheetSet): a layout in a drawing file.
namespace ACSMCOMPONENTS25Lib
{
    public class AcSmAcDbLayoutReference : AcSmFileReference
    {
        private string name = "";
        internal AcSmDatabase Database;

        public void InitNew(IAcSmPersist owner) => Database = owner.GetDatabase();

        public string GetName() => name;

        public void SetName(string name) => this.name = name ?? "";
    }
}
