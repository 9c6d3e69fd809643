// Stand-in for WPF's System.Windows.Media.Media3D.Transform3D (Mono has no PresentationCore): only the type, so that
// signatures naming it load (006's graphic elements).
namespace System.Windows.Media.Media3D
{
    public abstract class Transform3D
    {
    }
}
