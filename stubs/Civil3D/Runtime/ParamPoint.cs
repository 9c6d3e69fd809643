// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamPoint (see stubs/Civil3D): a point with its three values.
namespace Autodesk.Civil.Runtime
{
    public class ParamPoint
    {
        public ParamPoint(double station, double offset, double elevation)
        {
            Station = station;
            Offset = offset;
            Elevation = elevation;
        }

        public double Station { get; set; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
    }
}
