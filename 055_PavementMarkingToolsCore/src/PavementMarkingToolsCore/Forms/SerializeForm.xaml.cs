/*
 * WPF window code-behind whose constructor loads the markup-defined layout, with click handlers
 * for four buttons.
 */
using System.Windows;
using System.Windows.Controls;

namespace PavementMarkingToolsCore.Forms;

public partial class SerializeForm : Window
{
    public SerializeForm()
    {
        // Builds the elements declared in the XAML, so named controls exist only after this call
        // returns.
        InitializeComponent();
    }

    private void AllButton_Click(object sender, RoutedEventArgs e)
    {
        
    }

    private void SeparationButton_Click(object sender, RoutedEventArgs e)
    {

    }

    private void StripingButton_Click(object sender, RoutedEventArgs e)
    {

    }

    private void DivergeButton_Click(object sender, RoutedEventArgs e)
    {

    }
}
