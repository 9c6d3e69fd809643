// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.LayerTable (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class LayerTable : SymbolTable
    {
    }
}
