namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// A component whose flow splits into branches (true/false paths, cases); the subassembly traces its paths from these.
    /// </summary>
    public interface IHasConditionalBranches
    {
    }
}
