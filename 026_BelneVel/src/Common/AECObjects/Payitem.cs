/*
 * XML serialization model for a pay item reference file whose root element is PayItemReference,
 * holding repeated PayItem elements. Each pay item carries an ID and type, grouping and spec book
 * strings, compute method texts, a UnitOfMeasure element and an Adhocs list of name/value pairs
 * read from attributes. Each class keeps a public parameterless constructor, which XmlSerializer
 * needs to create instances when reading.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Common.AECObjects
{
    public class Adhoc
    {
        [XmlAttribute]
        public string Name { get; set; }
        [XmlAttribute]
        public string Value { get; set; }

        public Adhoc() { }
    }

    public class Adhocs
    {
        [XmlElement("Adhoc")]
        public List<Adhoc> adhoc { get; set; }
        public Adhocs() { }
    }

    [Serializable]
    [XmlRoot("PayItemReference")]
    public class AECMergeDatabase
    {
        [XmlElement("PayItem")]
        public List<PayItem> payItems { get; set; }
        public AECMergeDatabase() { }
    }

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
        /// XmlArray with XmlArrayItem maps this to an Adhocs wrapper element holding Adhoc
        /// children.
        /// </summary>
        [XmlArray("Adhocs"), XmlArrayItem("Adhoc")]
        public Adhoc[] adhoc { get; set; }
        public PayItem() { }
    }

    public class PayItemID
    {
        public string ID { get; set; }
        public string Type { get; set; }
        public PayItemID() { }
    }

}
