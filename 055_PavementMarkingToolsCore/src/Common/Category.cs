/*
 * One node of the pay item database XML tree: title, icon and description attributes, child
 * Category nodes, and PayItem entries that PayitemDatabase searches depth-first.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Common
{
    public class Category
    {
        [XmlAttribute]
        public string Title { get; set; }
        [XmlAttribute]
        public string Icon { get; set; }
        [XmlAttribute]
        public string Description { get; set; }

        [XmlElement("Category")]
        public List<Category> Categories { get; set; }
        [XmlElement("PayItem")]
        public List<PayItem> PayItems { get; set; }
    }
}
