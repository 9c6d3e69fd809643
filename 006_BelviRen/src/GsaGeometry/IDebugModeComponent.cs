namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// A component that acts only while debug mode is on.
    /// </summary>
    public interface IDebugModeComponent
    {
    }
}
