// Stand-in for WPF's System.Windows.Controls.CheckBox (Mono has no PresentationFramework): only the type, so that classes whose fields or bases name
// it load (026's palette and windows, held in static fields of its plain classes). It shows nothing.
namespace System.Windows.Controls
{
    public class CheckBox : ContentControl
    {
    }
}
