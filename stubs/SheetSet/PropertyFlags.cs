// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.PropertyFlags (see stubs/SheetSet): whether a custom property belongs to
// the sheet set itself or is copied to each sheet.
namespace ACSMCOMPONENTS25Lib
{
    public enum PropertyFlags
    {
        EMPTY = 0,
        CUSTOM_SHEETSET_PROP = 1,
        CUSTOM_SHEET_PROP = 2,
        IS_CHILD = 4
    }
}
