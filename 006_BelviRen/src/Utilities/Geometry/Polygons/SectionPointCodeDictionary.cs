/*
 * Binds the generic code dictionary to section points and their list type, and adds no members of
 * its own.
 */
namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionPointCodeDictionary : SectionObjectCodeDictionary<SectionPointData, SectionPointDataList>
    {
    }
}
