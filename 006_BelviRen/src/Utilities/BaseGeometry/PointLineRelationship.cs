/*
 * A point lies left of a line, on it, or right of it.
 */
namespace BelviRen.Utilities.BaseGeometry
{
    public enum PointLineRelationship
    {
        LeftOf, On, RightOf
    }
}
