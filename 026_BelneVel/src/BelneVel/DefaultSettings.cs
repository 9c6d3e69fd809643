using System.Collections.Generic;
using System.Xml.Serialization;

namespace BelneVel
{
    /// <summary>
    /// SettingsDefault.xml: whether the block paths are to be set to their defaults, and the post
    /// blocks offered.
    /// </summary>
    [XmlRoot("Settings")]
    public class DefaultSettings
    {
        public bool updateCellPaths { get; set; }

        [XmlArrayItem("name")]
        public List<string> postCells { get; set; } = new List<string>();
    }
}
