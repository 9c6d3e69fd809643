/*
 * Computes a circle's area from its radius, ignoring the second argument.
 */
using System;

namespace BelneVel
{
    public class AreaCircle : IAreaCalculation
    {
        public double Area(double radius, double notused)
        {
            return Math.PI * radius * radius;
        }
    }
}
