/*
 * Holds one pay item's number and description, mapped to same-named XML elements.
 */
namespace BelneVel
{
    using System.Xml.Serialization;

    public class PayItemEntry
    {
        [XmlElement("PayItemNumber")]
        public string PayItemNumber{ get; set; }

        [XmlElement("PayItemDescription")]
        public string PayItemDescription { get; set; }
    }
}
