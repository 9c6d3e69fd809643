// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Part (see stubs/Civil3D): the common part of pipes and structures:
// name, family type and shape, data fields, the network and reference surface (handles), and what the network's rules last
// recorded on it (values and error messages, which LIST shows). In the drawing file, inside <Pipe> or <Structure>:
//   name="S1" partType="Junction" shape="Cylinder" network="60" surface="4A"
//   <field name="Thickness" context="Undefined" value="6" units="inch" />   <ruleValue name="Side Clearance" value="0.5" />
//   <ruleError name="Side Clearance" message="..." />
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Part : Entity
    {
        private string network = "", surface = "";

        public string Description { get; set; } = "";
        public PartType PartType { get; set; }
        public BoundingShapeType BoundingShape { get; set; }
        public PartDataRecord PartData { get; private set; } = new PartDataRecord();
        public abstract Point3d Position { get; }

        public ObjectId NetworkId
        {
            get => Refs.Find(Database, network);
            set => network = value.IsNull ? "" : value.Handle.ToString();
        }

        public ObjectId RefSurfaceId
        {
            get => Refs.Find(Database, surface);
            set => surface = value.IsNull ? "" : value.Handle.ToString();
        }

        /// <summary>What the rules recorded: ("value" or "error", parameter name, text), in order.</summary>
        internal List<string[]> RuleResults { get; } = new List<string[]>();

        /// <summary>The part's data fields and shape taken from a part size (placing a part).</summary>
        internal void TakeSize(PartSize size)
        {
            PartData = new PartDataRecord();
            PartData.Fields.AddRange(size.PartData.Fields);
            BoundingShape = size.BoundingShape;
            Description = size.Name;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("description", Description);
            filer.Write("partType", PartType.ToString());
            filer.Write("shape", BoundingShape.ToString());
            if (network != "") filer.Write("network", network);
            if (surface != "") filer.Write("surface", surface);
            WriteFields(filer, PartData);
            foreach (string[] r in RuleResults)
                filer.Element.Add(new XElement("rule" + (r[0] == "value" ? "Value" : "Error"), new XAttribute("name", r[1]), new XAttribute(r[0] == "value" ? "value" : "message", r[2])));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            Description = filer.ReadString("description", "");
            PartType = filer.ReadEnum("partType", PartType.Undefined);
            BoundingShape = filer.ReadEnum("shape", BoundingShapeType.Undefined);
            network = filer.ReadString("network", "");
            surface = filer.ReadString("surface", "");
            PartData = ReadFields(filer);
            RuleResults.Clear();
            foreach (XElement e in filer.Element.Elements().Where(e => e.Name == "ruleValue" || e.Name == "ruleError"))
                RuleResults.Add(new[] { e.Name == "ruleValue" ? "value" : "error", (string)e.Attribute("name"), (string)e.Attribute(e.Name == "ruleValue" ? "value" : "message") });
        }

        internal static void WriteFields(DrawingFiler filer, PartDataRecord record)
        {
            foreach (PartDataField f in record.Fields)
                filer.Element.Add(new XElement("field", new XAttribute("name", f.Name), new XAttribute("context", f.Context.ToString()),
                    new XAttribute("value", f.Value is double d ? DrawingFiler.Format(d) : f.Value?.ToString() ?? ""),
                    new XAttribute("type", f.Value is double ? "double" : "string"), new XAttribute("units", f.Units),
                    new XAttribute("fromList", f.IsFromList ? "true" : "false"), new XAttribute("fromRange", f.IsFromRange ? "true" : "false")));
        }

        internal static PartDataRecord ReadFields(DrawingFiler filer)
        {
            var record = new PartDataRecord();
            foreach (XElement e in filer.Element.Elements("field"))
            {
                string value = (string)e.Attribute("value") ?? "";
                record.Fields.Add(new PartDataField
                {
                    Name = (string)e.Attribute("name") ?? "",
                    Description = (string)e.Attribute("description") ?? "",
                    Context = e.Attribute("context") == null ? PartContextType.Undefined : (PartContextType)System.Enum.Parse(typeof(PartContextType), (string)e.Attribute("context")),
                    Value = (string)e.Attribute("type") == "string" ? (object)value : double.Parse(value, CultureInfo.InvariantCulture),
                    Units = (string)e.Attribute("units") ?? "",
                    IsFromList = (string)e.Attribute("fromList") == "true",
                    IsFromRange = (string)e.Attribute("fromRange") == "true"
                });
            }
            return record;
        }
    }
}
