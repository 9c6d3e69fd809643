// Stand-in for WPF's System.Windows.UIElement (Mono has no PresentationCore): the type and its visibility, a plain value
// here (nothing is shown), so that code that hides and shows elements runs (026's hover windows).
namespace System.Windows
{
    public class UIElement
    {
        public Visibility Visibility { get; set; }
    }
}
