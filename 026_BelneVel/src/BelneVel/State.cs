using System.Xml.Serialization;

namespace BelneVel
{
    /// <summary>
    /// One state of the StateSymbology list in Peltelin.Signs.xml: its name, whether it is used,
    /// and the layers of panels and posts in that state.
    /// </summary>
    [XmlRoot("State")]
    public class State
    {
        [XmlAttribute]
        public string name { get; set; }

        [XmlAttribute]
        public bool set { get; set; }

        [XmlAttribute]
        public string PanelLayer { get; set; }

        [XmlAttribute]
        public string PostLayer { get; set; }
    }
}
