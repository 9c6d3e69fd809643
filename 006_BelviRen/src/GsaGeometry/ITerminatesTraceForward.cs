namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// A component at which tracing a conditional path forward stops.
    /// </summary>
    public interface ITerminatesTraceForward
    {
    }
}
