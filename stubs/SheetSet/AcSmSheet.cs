// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmSheet (see stubs/SheetSet): a sheet, naming its layout and drawing.
namespace ACSMCOMPONENTS25Lib
{
    public class AcSmSheet : IAcSmComponent
    {
        internal AcSmDatabase Database;
        internal string Title = "", Number = "", LayoutName = "", FileName = "";

        public AcSmDatabase GetDatabase() => Database;
        public string GetTypeName() => "AcSmSheet";
        public string GetName() => Title;

        public void SetTitle(string title)
        {
            Database.CheckLocked();
            Title = title ?? "";
        }

        public void SetNumber(string number)
        {
            Database.CheckLocked();
            Number = number ?? "";
        }
    }
}
