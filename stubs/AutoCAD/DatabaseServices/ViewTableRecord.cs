// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ViewTableRecord (see stubs/AutoCAD): a view's centre and size,
// as Editor.GetCurrentView gives and SetCurrentView takes.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class ViewTableRecord : SymbolTableRecord
    {
        public Point2d CenterPoint { get; set; }
        public double Width { get; set; } = 1;
        public double Height { get; set; } = 1;
    }
}
