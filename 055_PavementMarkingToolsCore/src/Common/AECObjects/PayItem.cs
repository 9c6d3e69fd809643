/*
 * Describes one pay item as XmlSerializer reads it: an ID element with its type, group, spec book
 * and description strings, a units attribute, compute method texts and Adhoc name/value entries.
 */
using System;
using System.Xml.Serialization;

namespace Common.AECObjects
{
    public class PayItem
    {
        [XmlElement("PayItemID")]
        public PayItemID payItemID { get; set; }
        public string GroupId { get; set; }
        public string SpecBookVersion { get; set; }
        public string PayItemDescription { get; set; }
        [XmlElement("UnitOfMeasure")]
        public UnitOfMeasure unitOfMeasure { get; set; }
        public string ComputeMethod { get; set; }
        public string ComputeMethod3D { get; set; }
        public string ComputeMethodDescription { get; set; }


        /// <summary>
        /// Read from an Adhocs wrapper element that holds one Adhoc child per entry.
        /// </summary>
        [XmlArrayItem("Adhoc"), XmlArray("Adhocs")]
        public Adhoc[] adhoc { get; set; }
    }


    public class PayItemID
    {
        public string ID { get; set; }
        public string Type { get; set; }
    }

    public class UnitOfMeasure
    {
        [XmlAttribute]
        public string units { get; set; }
    }
}
