/*
 * Holds name/value pairs read from XML attributes, with Adhocs gathering repeated Adhoc elements
 * into one list.
 */
using System.Xml.Serialization;

namespace Common.AECObjects
{
    public class Adhoc
    {
        [XmlAttribute]
        public string Name { get; set; }
        [XmlAttribute]
        public string Value { get; set; }
    }

    public class Adhocs
    {
        [XmlElement("Adhoc")]
        public System.Collections.Generic.List<Adhoc> adhoc { get; set; }
    }
}
