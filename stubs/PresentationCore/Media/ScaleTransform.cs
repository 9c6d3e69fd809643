// Stand-in for WPF's System.Windows.Media.ScaleTransform (Mono has no PresentationCore): a scale along x and y.
namespace System.Windows.Media
{
    public sealed class ScaleTransform : Transform
    {
        public ScaleTransform(double scaleX, double scaleY)
        {
            ScaleX = scaleX;
            ScaleY = scaleY;
        }

        public double ScaleX { get; set; }
        public double ScaleY { get; set; }
    }
}
