/*
 * Polygon enums: area classification, cut or fill material, a point's place relative to a polygon,
 * and whether clipping keeps the inside or outside.
 */
namespace BelviRen.Utilities.Geometry.Polygons
{
    public enum AreaClassificationType
    {
        Any,
        Above,
        Below,
        On,
        EnclosedBy,
        None,
        Surface
    }

    public enum SectionMaterialType
    {
        Cut,
        Fill,
        Neither,
        Both
    }

    public enum PointPolygonRelationship
    {
        Inside,
        Outside,
        On,
        Unknown
    }

    /// <summary>
    /// This shares its name with the ClipType in the Clipper namespace, so importing both
    /// namespaces makes the name ambiguous.
    /// </summary>
    public enum ClipType
    {
        clipOutside,
        clipInside
    }
}
