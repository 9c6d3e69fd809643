// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition (see stubs/Civil3D):
// named properties and the object kinds (DXF names) the set applies to. In the drawing file:
// <PropertySetDefinition key="Name" description="..." appliesTo="LINE,ARC" exclusive="false"><property id="1" name="..."
// dataType="Text" default=""/></PropertySetDefinition>.
using System.Collections.Specialized;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public class PropertySetDefinition : DBObject
    {
        public string Description { get; set; } = "";
        public PropertyDefinitionCollection Definitions { get; } = new PropertyDefinitionCollection();
        public StringCollection AppliesToFilter { get; private set; } = new StringCollection();
        public bool IsExclusiveFilter { get; private set; }

        public void SetAppliesToFilter(StringCollection filter, bool exclusive)
        {
            AppliesToFilter = filter;
            IsExclusiveFilter = exclusive;
        }

        /// <summary>Does the set apply to objects of this DXF name?</summary>
        internal bool AppliesTo(string dxfName) =>
            AppliesToFilter.Count == 0 || AppliesToFilter.Cast<string>().Contains(dxfName) != IsExclusiveFilter;

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("description", Description);
            filer.Write("appliesTo", string.Join(",", AppliesToFilter.Cast<string>()));
            filer.Write("exclusive", IsExclusiveFilter);
            foreach (PropertyDefinition d in Definitions)
                filer.Element.Add(new XElement("property", new XAttribute("id", d.Id), new XAttribute("name", d.Name),
                    new XAttribute("dataType", d.DataType), new XAttribute("default", d.DefaultData ?? "")));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Description = filer.ReadString("description", "");
            AppliesToFilter = new StringCollection();
            AppliesToFilter.AddRange(filer.ReadString("appliesTo", "").Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries));
            IsExclusiveFilter = filer.ReadBool("exclusive");
            Definitions.Clear();
            foreach (XElement p in filer.Element.Elements("property"))
                Definitions.Add(new PropertyDefinition
                {
                    Name = (string)p.Attribute("name"),
                    DataType = (DataType)System.Enum.Parse(typeof(DataType), (string)p.Attribute("dataType")),
                    DefaultData = (string)p.Attribute("default")
                });
        }
    }
}
