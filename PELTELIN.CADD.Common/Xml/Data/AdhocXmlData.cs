using System;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>One ad-hoc entry of a pay item, e.g. <c>"CYCLES",0,0,"3"</c> (label, two positions, value).</summary>
    [Serializable]
    public class AdhocXmlData
    {
        [XmlText] public string Adhoc { get; set; } = "";
    }
}
