/*
 * An XML-serializable record for one pay item group, written as a "PayityemGroup" element. Here
 * lumpSum becomes an attribute and the other stored fields become child elements.
 */
using System;
using System.Xml.Serialization;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    [Serializable()]
    [XmlType("PayityemGroup")]
    public class PayItemGroup
    {
        public PayItemGroup()
        {
            // No argument ctor required by Serializer.
        }

        [XmlAttribute]
        public string lumpSum
        {
            get;
            set;
        }

        [XmlElement]
        public string itemGroupID
        {
            get;
            set;
        }

        [XmlElement]
        public string itemGroupDescription
        {
            get;
            set;
        }

        [XmlElement]
        public string estimatedQuantity
        {
            get;
            set;
        }

        [XmlElement]
        public string unitOfMeasure
        {
            get;
            set;
        }

        [XmlElement]
        public string specBookVersion
        {
            get;
            set;
        }

        /// <summary>
        /// XmlIgnore keeps this out of the XML, so after deserialization it stays null until code
        /// sets it.
        /// </summary>
        [XmlIgnore]
        public string FormulaUnit
        {
            get;
            set;
        }
    }
}
