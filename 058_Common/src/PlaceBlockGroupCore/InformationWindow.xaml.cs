using System.Windows;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// The palette's Info button: plug-in name, version and log file.
    /// </summary>
    public partial class InformationWindow : Window
    {
        public InformationWindow()
        {
            InitializeComponent();
            TextBlockName.Text = Program.EnglishReadablePluginName;
            TextBlockVersion.Text = "Version " + typeof(InformationWindow).Assembly.GetName().Version;
            TextBlockLog.Text = "Log file: " + Program.GetLogFilePath;
        }
    }
}
