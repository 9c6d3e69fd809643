// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PointInMem (see stubs/Civil3D): a station, offset and elevation.
namespace Autodesk.Civil.DatabaseServices
{
    public class PointInMem
    {
        public double Station { get; set; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
    }
}
