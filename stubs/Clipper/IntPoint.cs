// Stand-in for the core of the Clipper polygon library (5.1 API; the project holds only its enums and PolyTree):
// an integer point. Compiled into 006_BelviRen, in its namespace, beside those files.
namespace BelviRen.Utilities.Clipper
{
    public struct IntPoint
    {
        public long X;
        public long Y;

        public IntPoint(long X, long Y)
        {
            this.X = X;
            this.Y = Y;
        }
    }
}
