// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.TextStyleTable (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class TextStyleTable : SymbolTable
    {
    }
}
