// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.RegAppTable (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class RegAppTable : SymbolTable
    {
    }
}
