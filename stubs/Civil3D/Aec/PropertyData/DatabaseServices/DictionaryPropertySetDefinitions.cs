// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions (see
// stubs/Civil3D): the drawing's property set definitions by name.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public class DictionaryPropertySetDefinitions : Aec.DatabaseServices.Dictionary
    {
        public DictionaryPropertySetDefinitions(Database database) : base(database, "AEC_PROPERTY_SET_DEFS") { }

        public override DBObject NewEntry() => new PropertySetDefinition();
    }
}
