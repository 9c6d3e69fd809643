/*
 * Computes a rectangle's area as length times height.
 */
namespace BelneVel
{
    public class AreaBox : IAreaCalculation
    {
        public double Area(double length, double height)
        {
            return length * height; //L x H
        }
    }
}
