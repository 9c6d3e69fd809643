// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.BlockTable (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class BlockTable : SymbolTable
    {
    }
}
