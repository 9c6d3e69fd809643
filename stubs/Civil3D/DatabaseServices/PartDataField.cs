// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PartDataField (see stubs/Civil3D): one value of a part's data.
//   <field name="InOff" context="Undefined" value="2" units="feet" type="double" fromList="false" fromRange="false" />
namespace Autodesk.Civil.DatabaseServices
{
    public class PartDataField
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public PartContextType Context { get; set; }
        /// <summary>The field's context as Civil 3D names it (the context's name, or the field's name without one).</summary>
        public string ContextString => Context == PartContextType.Undefined ? Name : Context.ToString();
        /// <summary>A double, unless the field's type says string.</summary>
        public object Value { get; set; }
        public string Units { get; set; } = "";
        public bool IsFromList { get; set; }
        public bool IsFromRange { get; set; }
    }
}
