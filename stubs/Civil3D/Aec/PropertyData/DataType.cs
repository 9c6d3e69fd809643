// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DataType (see stubs/Civil3D): the kinds of property values.
namespace Autodesk.Aec.PropertyData
{
    public enum DataType
    {
        Integer,
        Real,
        Text,
        TrueFalse
    }
}
