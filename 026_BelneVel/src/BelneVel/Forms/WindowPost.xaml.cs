using System.Collections.Generic;
using System.Windows;

namespace BelneVel.Forms
{
    /// <summary>
    /// The hover window of the label jig when it is over a post.
    /// </summary>
    public partial class WindowPost : Window
    {
        public WindowPost()
        {
            InitializeComponent();
        }

        public void SetText(List<string> payItems, string station, string assembly, string alignment)
        {
            tip.PostPayItem.Content = string.Join(System.Environment.NewLine, payItems);
            tip.PostStation.Content = station;
            tip.PostAssembly.Content = assembly;
            tip.PostAlignment.Content = alignment;
        }

        public void Move(double x, double y)
        {
            Left = x + 20;
            Top = y + 50;
        }
    }
}
