using Autodesk.AutoCAD.DatabaseServices;

namespace MelvoVik
{
    /// <summary>
    /// One picked curve as the line calculator lists it. The grid shows the properties in this order, and the CSV export
    /// reads Layer, LineType and Length by that position (1, 2 and 4).
    /// </summary>
    public class PELTELINEntity
    {
        public ObjectId ObjectId { get; set; }
        public string Layer { get; set; }
        public string LineType { get; set; }
        public Autodesk.AutoCAD.Colors.Color Color { get; set; }
        public double Length { get; set; }
        public int Index { get; set; }
    }
}
