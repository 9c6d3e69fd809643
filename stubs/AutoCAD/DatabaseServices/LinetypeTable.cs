// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.LinetypeTable (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class LinetypeTable : SymbolTable
    {
    }
}
