// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferenceProperty (see stubs/AutoCAD): one dynamic
// parameter of a block reference (those its definition declares), its value kept by the reference.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DynamicBlockReferenceProperty
    {
        private readonly BlockReference reference;

        internal DynamicBlockReferenceProperty(BlockReference reference, string name)
        {
            this.reference = reference;
            PropertyName = name;
        }

        public string PropertyName { get; }

        public object Value
        {
            get => reference.DynamicValues.TryGetValue(PropertyName, out double value) ? value : 0.0;
            set => reference.DynamicValues[PropertyName] = System.Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
