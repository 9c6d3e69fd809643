/*
 * Describes the XML layout of a pay item reference file for XmlSerializer. A PayItemReference root
 * holds PayItem elements, each with a nested ID and Type, a units attribute on UnitOfMeasure,
 * compute method text, and Adhoc name/value entries.
 */
using System;
using System.Xml.Serialization;

namespace Common.AECObjects
{

    public class Adhoc
    {
        [XmlAttribute] public string Name { get; set; }
        [XmlAttribute] public string Value { get; set; }
    }

    /// <summary>
    /// Holds Adhoc elements directly in a list with no wrapper element, so each one sits straight
    /// under the element this type maps to.
    /// </summary>
    public class Adhocs
    {
        [XmlElement("Adhoc")] public System.Collections.Generic.List<Adhoc> adhoc { get; set; }
    }

    [Serializable]
    [XmlRoot("PayItemReference")]
    public class AECMergeDatabase
    {
        [XmlElement("PayItem")] public System.Collections.Generic.List<PayItem> payItems { get; set; }
    }

    public class PayItem
    {
        [XmlElement("PayItemID")] public PayItemID payItemID { get; set; }
        public string GroupId { get; set; }
        public string SpecBookVersion { get; set; }
        public string PayItemDescription { get; set; }
        [XmlElement("UnitOfMeasure")] public UnitOfMeasure unitOfMeasure { get; set; }
        public string ComputeMethod { get; set; }
        public string ComputeMethod3D { get; set; }
        public string ComputeMethodDescription { get; set; }
        /// <summary>
        /// Serialized as one Adhocs wrapper element containing one Adhoc element per entry, each
        /// carrying Name and Value as attributes.
        /// </summary>
        [XmlArrayItem("Adhoc")]
        [XmlArray("Adhocs")]
        public Adhoc[] adhoc { get; set; }
    }

    public class PayItemID
    {
        public string ID { get; set; }
        public string Type { get; set; }
    }

    public class UnitOfMeasure
    {
        [XmlAttribute] public string units { get; set; }
    }
}
