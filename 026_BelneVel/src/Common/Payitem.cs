/*
 * XML model for a category tree of pay items: each Category has Title, Icon and Description
 * attributes and may nest further Category and PayItem elements. A PayItem holds an Icon and an
 * Attributes element. Its Description and ToString surface the attributes' description for
 * display, and NonePayItem shows as an empty string.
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
        public Category() { }
    }

    public class PayItem
    {
        [XmlAttribute]
        public string Icon { get; set; }
        [XmlElement("Attributes")]
        public Attributes attributes { get; set; }

        public PayItem() { }

        public string Description
        {
            get
            {
                // Returns an empty string instead of throwing when the Attributes element was
                // absent.
                return this.attributes == null ? string.Empty : this.attributes.Description;
            }
        }

        public override string ToString()
        {
            return attributes.Description;
        }
    }

    public class NonePayItem : PayItem
    {
        public override string ToString()
        {
            return string.Empty;
        }
        public NonePayItem() { }
    }
}
