// Stand-in for WPF's System.Windows.Media.Media3D.Size3D (Mono has no PresentationCore): only the type, so that
// signatures naming it load (006's host callbacks).
namespace System.Windows.Media.Media3D
{
    public struct Size3D
    {
    }
}
