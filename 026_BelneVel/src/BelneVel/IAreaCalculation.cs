namespace BelneVel
{
    public interface IAreaCalculation
    {
        double Area(double first, double second);
    }
}
