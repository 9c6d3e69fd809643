namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// A component that makes several points, links or shapes at once.
    /// </summary>
    public interface IComplexGeom
    {
    }
}
