// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.PropertySetData (see stubs/Civil3D): the
// value of one property (by its definition's Id) in a property set.
namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public class PropertySetData
    {
        private readonly object data;

        internal PropertySetData(int id, object data)
        {
            Id = id;
            this.data = data;
        }

        public int Id { get; }

        public object GetData() => data;
    }
}
