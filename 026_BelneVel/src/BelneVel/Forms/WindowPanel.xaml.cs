using System.Windows;

namespace BelneVel.Forms
{
    /// <summary>
    /// The hover window of the label jig when it is over a panel.
    /// </summary>
    public partial class WindowPanel : Window
    {
        public WindowPanel()
        {
            InitializeComponent();
        }

        public void SetText(string name, string size, string payItem, string assembly, string alignment)
        {
            tip.PanelName.Content = name;
            tip.PanelSize.Content = size;
            tip.PanelPayItem.Content = payItem;
            tip.PanelAssembly.Content = assembly;
            tip.PanelAlignment.Content = alignment;
        }

        public void Move(double x, double y)
        {
            Left = x + 20;
            Top = y + 50;
        }
    }
}
