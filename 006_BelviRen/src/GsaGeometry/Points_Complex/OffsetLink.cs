/*
 * Declares an empty class with only a parameterless constructor.
 */
namespace BelviRen.GsaGeometry.Points_Complex
{
    public class OffsetLink
    {
        public OffsetLink()
        {
        }
    }
}
