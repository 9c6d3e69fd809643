// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.PropertySet (see stubs/Civil3D): the values
// of one property set definition attached to an object (kept in the object's extension dictionary). In the drawing file:
// <PropertySet key="Name" definition="Name"><value id="1">text</value></PropertySet>; a value never set is the default.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public class PropertySet : DBObject
    {
        private readonly Dictionary<int, object> values = new Dictionary<int, object>();

        public string PropertySetDefinitionName { get; internal set; } = "";

        public ObjectId PropertySetDefinition => new DictionaryPropertySetDefinitions(Database).GetAt(PropertySetDefinitionName);

        private PropertySetDefinition Definition() =>
            Aec.DatabaseServices.Dictionary.Use(Database, tr => (PropertySetDefinition)tr.GetObject(PropertySetDefinition, OpenMode.ForRead));

        /// <summary>The values of every property of the definition (the default where none was set).</summary>
        public IList<PropertySetData> PropertySetData =>
            Definition().Definitions.Select(d => new PropertySetData(d.Id, values.TryGetValue(d.Id, out object v) ? v : d.DefaultData)).ToList();

        public int PropertyNameToId(string name) =>
            Definition().Definitions.FirstOrDefault(d => d.Name == name)?.Id
            ?? throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "no property " + name + " in " + PropertySetDefinitionName);

        public object GetAt(int id) =>
            values.TryGetValue(id, out object v) ? v : Definition().Definitions.First(d => d.Id == id).DefaultData;

        public void SetAt(int id, object value) => values[id] = value;

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("definition", PropertySetDefinitionName);
            foreach (KeyValuePair<int, object> v in values.OrderBy(v => v.Key))
                filer.Element.Add(new XElement("value", new XAttribute("id", v.Key), v.Value?.ToString() ?? ""));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            PropertySetDefinitionName = filer.ReadString("definition", "");
            values.Clear();
            foreach (XElement v in filer.Element.Elements("value")) values[(int)v.Attribute("id")] = v.Value;
        }
    }
}
