// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Table (see stubs/AutoCAD): rows of text cells at Position (the
// drawing file keeps each row as <row><cell text="..."/>...</row>); it draws as one text line a row.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Table : Entity
    {
        private List<List<Cell>> rows = new List<List<Cell>>();

        public Table()
        {
            Cells = new CellRange(this);
        }

        public Point3d Position { get; set; }
        public int Rows => rows.Count;
        public int Columns => rows.Count == 0 ? 0 : rows[0].Count;
        public CellRange Cells { get; }

        internal Cell CellAt(int row, int column) => rows[row][column];

        public void SetSize(int rows, int columns) =>
            this.rows = Enumerable.Range(0, rows).Select(r => Enumerable.Range(0, columns).Select(c => new Cell()).ToList()).ToList();

        internal override IEnumerable<Point3d> ExtentPoints() => new[] { Position };

        public override void TransformBy(Matrix3d transform) => Position = transform * Position;

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (List<Cell> row in rows) wd.Geometry.Record("table row at " + Position + ": " + string.Join(" | ", row.Select(c => c.TextString)));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("position", Position);
            foreach (List<Cell> row in rows)
                filer.Element.Add(new XElement("row", row.Select(c => new XElement("cell", new XAttribute("text", c.TextString)))));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Position = filer.ReadPoint3d("position");
            rows = filer.Element.Elements("row").Select(r => r.Elements("cell").Select(c => new Cell { TextString = (string)c.Attribute("text") ?? "" }).ToList()).ToList();
        }
    }
}
