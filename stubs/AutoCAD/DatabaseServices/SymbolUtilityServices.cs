// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public static class SymbolUtilityServices
    {
        /// <summary>eInvalidInput when the name is empty or holds a character symbol names can't: &lt; &gt; / \ " : ; ? * | , = `.</summary>
        public static void ValidateSymbolName(string name, bool allowVerticalBar)
        {
            if (string.IsNullOrEmpty(name) || name.IndexOfAny("<>/\\\":;?*,=`".ToCharArray()) >= 0 || (!allowVerticalBar && name.Contains("|")))
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "invalid symbol name " + name);
        }

        public static ObjectId GetBlockModelSpaceId(Database db) => db.Table<BlockTable>(db.BlockTableId)[BlockTableRecord.ModelSpace];
    }
}
