// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ViewTable (see stubs/AutoCAD): the named views.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class ViewTable : SymbolTable
    {
    }
}
