/*
 * Declares an internal class that holds nothing but an empty parameterless constructor.
 */
namespace BelviRen.GsaGeometry.Logical
{
    internal class GetTargetProperties
    {
        public GetTargetProperties()
        {
        }
    }
}
