/*
 * Maps an XML document whose root is PayItemReference onto a list of PayItem elements for
 * XmlSerializer.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Common.AECObjects
{
    [Serializable()]
    [XmlRoot("PayItemReference")]
    public class AECMergeDatabase
    {

        [XmlElement("PayItem")]
        public List<PayItem> payItems { get; set; }

    }
}
