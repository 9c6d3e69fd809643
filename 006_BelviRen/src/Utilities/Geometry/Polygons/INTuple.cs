/*
 * A generic tuple, read by index, that reports its dimension as a byte.
 */
namespace BelviRen.Utilities.Geometry.Polygons
{
    public interface INTuple<T>
    {
        byte Dimension();
        T Item(int itemIndex);
    }
}
