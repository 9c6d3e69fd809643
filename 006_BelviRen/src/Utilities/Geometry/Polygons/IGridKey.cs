namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// The key of a grid cell: its lower-left coordinate on each axis. Keys that snap to the same
    /// cell are equal.
    /// </summary>
    public interface IGridKey
    {
        double Item(int i);
    }
}
