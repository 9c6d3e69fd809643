using Autodesk.AutoCAD.DatabaseServices;

namespace PavementMarkingToolsCore
{
    /// <summary>The extension forms of GreenBikeLaneHelpers' entity and record helpers, which EcpUC calls.</summary>
    public static class EntityExtensions
    {
        public static void HighLightEntity(this Entity entity) => GreenBikeLaneHelpers.HighLightEntity(entity);

        public static TypedValue[] GetXrecordValues(this ObjectId id, string xrecordName) => GreenBikeLaneHelpers.GetXrecordValues(id, xrecordName);

        public static string GetTypedValueString(this TypedValue[] values, int index) => GreenBikeLaneHelpers.GetTypedValueString(values, index);
    }
}
