// Stand-in for SybeTraAppUtils (outside library, not served by any registry): angle constants.
namespace SybeTraAppUtils.Extensions
{
    public static class DoubleExtensions
    {
        public const double DegreesToRadians = System.Math.PI / 180.0;
        public const double TwoPi = 2.0 * System.Math.PI;
    }
}
