// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Cell (see stubs/AutoCAD): one table cell's text.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Cell
    {
        public string TextString { get; set; } = "";
    }
}
