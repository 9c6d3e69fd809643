using System;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>A unit of measure of the pay items (e.g. "LF") and the kind of quantity it measures (e.g. "Linear").</summary>
    [Serializable]
    public class UnitOfMeasureXmlData
    {
        public string UnitOfMeasure { get; set; } = "";
        public string Type { get; set; } = "";
    }
}
