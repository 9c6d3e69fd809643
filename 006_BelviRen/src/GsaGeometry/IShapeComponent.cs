namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// A component that makes shapes.
    /// </summary>
    public interface IShapeComponent
    {
    }
}
