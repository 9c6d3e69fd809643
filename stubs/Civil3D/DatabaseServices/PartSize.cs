// The stand-in's own (see stubs/Civil3D): one size of a parts list's part family (Civil 3D keeps these inside the parts
// list), with its shape, dimensions and data fields, which a part placed from it takes. In the drawing file:
//   <PartSize name="48 inch Manhole" family="71" shape="Cylinder" diameter="4" innerDiameter="3.5" height="8" floorThickness="0.5">
//     <field name="BarrelHeight" context="BarrelHeight" value="48" />
//   </PartSize>
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class PartSize : Entity
    {
        internal string Family { get; set; } = "";
        public BoundingShapeType BoundingShape { get; set; }
        public double DiameterOrWidth { get; set; }
        public double InnerDiameterOrWidth { get; set; }
        public double Height { get; set; }
        public double FloorThickness { get; set; }
        public PartDataRecord PartData { get; private set; } = new PartDataRecord();

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("family", Family);
            filer.Write("shape", BoundingShape.ToString());
            filer.Write("diameter", DiameterOrWidth);
            filer.Write("innerDiameter", InnerDiameterOrWidth);
            filer.Write("height", Height);
            filer.Write("floorThickness", FloorThickness);
            Part.WriteFields(filer, PartData);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            Family = filer.ReadString("family", "");
            BoundingShape = filer.ReadEnum("shape", BoundingShapeType.Cylinder);
            DiameterOrWidth = filer.ReadDouble("diameter");
            InnerDiameterOrWidth = filer.ReadDouble("innerDiameter", DiameterOrWidth);
            Height = filer.ReadDouble("height");
            FloorThickness = filer.ReadDouble("floorThickness");
            PartData = Part.ReadFields(filer);
        }
    }
}
