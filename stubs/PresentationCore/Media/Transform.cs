// Stand-in for WPF's System.Windows.Media.Transform (Mono has no PresentationCore): a 2-D transform.
namespace System.Windows.Media
{
    public abstract class Transform
    {
    }
}
