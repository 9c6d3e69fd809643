// Stand-in for WPF's System.Windows.Markup.IStyleConnector (Mono has no PresentationFramework): only the type and its member, so that classes that
// implement it load (026's palette and windows, held in static fields of its plain classes). It shows nothing.
namespace System.Windows.Markup
{
    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
