// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.RegAppTableRecord (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class RegAppTableRecord : SymbolTableRecord
    {
    }
}
