// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public static class SymbolUtilityServices
    {
        public static ObjectId GetBlockModelSpaceId(Database db) => db.Table<BlockTable>(db.BlockTableId)[BlockTableRecord.ModelSpace];
    }
}
