using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;

namespace BelneVel
{
    /// <summary>
    /// A sign assembly: its panels on the front and back grid, and its post. Saved to and opened
    /// from an XML file.
    /// </summary>
    public class SignAssembly : INotifyPropertyChanged
    {
        private string name = string.Empty;
        private string displayName = string.Empty;
        private string structure = string.Empty;
        private string justification = string.Empty;

        public event PropertyChangedEventHandler PropertyChanged;

        private void Changed([CallerMemberName] string property = "") => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));

        public string Name { get => name; set { name = value; Changed(); } }
        public string DisplayName { get => displayName; set { displayName = value; Changed(); } }
        public string Structure { get => structure; set { structure = value; Changed(); } }
        public string Justification { get => justification; set { justification = value; Changed(); } }
        public bool Combined { get; set; }
        public DateTime CreatedTime { get; set; } = DateTime.Now;
        public ObservableCollection<SignPanel> Panels { get; set; } = new ObservableCollection<SignPanel>();
        public SignPost Post { get; set; } = new SignPost();

        [XmlIgnore]
        public bool IsPanelAndPost => Structure == "Panel and Post";

        [XmlIgnore]
        public bool IsPanelOnly => Structure == "Panel Only";

        [XmlIgnore]
        public bool IsPostOnly => Structure == "Post Only";

        /// <summary>
        /// The area of all panels, in square feet.
        /// </summary>
        [XmlIgnore]
        public double Area => Panels.Sum(p => p.Area);

        /// <summary>
        /// The widest row of front panels, in feet.
        /// </summary>
        [XmlIgnore]
        public double Width => Panels.Where(p => p.Front).GroupBy(p => p.Row).Select(row => row.Sum(p => p.Width)).DefaultIfEmpty(0).Max() / 12.0;

        public SignAssembly Copy()
        {
            SignAssembly copy = (SignAssembly)MemberwiseClone();
            copy.PropertyChanged = null;
            copy.Panels = new ObservableCollection<SignPanel>(Panels.Select(p => p.Copy()));
            copy.Post = new SignPost
            {
                AssemblyName = Post.AssemblyName, PayItem = Post.PayItem, PayName = Post.PayName, Installation = Post.Installation,
                Mounting = Post.Mounting, State = Post.State, SignType = Post.SignType, Option = Post.Option, BlockName = Post.BlockName,
                PayItems = Post.PayItems.ToList()
            };
            return copy;
        }

        /// <summary>
        /// Reads an assembly file. Without loadSettings the post's choices are left out and only
        /// the panels come in. Null when the file can't be read.
        /// </summary>
        public static SignAssembly XMLOpen(string path, bool loadSettings)
        {
            try
            {
                SignAssembly assembly;
                using (var reader = new StreamReader(path))
                    assembly = (SignAssembly)new XmlSerializer(typeof(SignAssembly)).Deserialize(reader);
                if (!loadSettings)
                    assembly.Post = new SignPost();
                return assembly;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("SignAssembly - XMLOpen: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Asks where to save the assembly and writes it there.
        /// </summary>
        public static void XMLSave(SignAssembly assembly)
        {
            var dialog = new Microsoft.Win32.SaveFileDialog { Filter = "Assembly (*.xml)|*.xml", FileName = assembly.Name + ".xml" };
            if (dialog.ShowDialog() == true)
                XMLSave(assembly, dialog.FileName);
        }

        internal static void XMLSave(SignAssembly assembly, string path)
        {
            using (var writer = new StreamWriter(path))
                new XmlSerializer(typeof(SignAssembly)).Serialize(writer, assembly);
        }
    }
}
