/*
 * Computes a triangle's area as half the product of run and rise.
 */
namespace BelneVel
{
    public class AreaTriangle : IAreaCalculation
    {
        public double Area(double run, double rise)
        {
            return 0.5 * run * rise;
        }
    }
}
