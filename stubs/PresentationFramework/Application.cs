// Stand-in for WPF's System.Windows.Application (Mono has no PresentationFramework): LoadComponent, which the windows'
// generated InitializeComponent calls, loads nothing here (there is no XAML reader), so their named parts stay unset.
namespace System.Windows
{
    public class Application
    {
        public static void LoadComponent(object component, Uri resourceLocator) { }
    }
}
