// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.PropertyDefinition (see stubs/Civil3D): one
// property of a property set definition; its Id is given when it is added to the definition.
using Autodesk.Aec.PropertyData;

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public class PropertyDefinition
    {
        public int Id { get; internal set; }
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public DataType DataType { get; set; } = DataType.Text;
        public object DefaultData { get; set; }
    }
}
