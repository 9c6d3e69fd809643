using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>One category of the Entity Manager catalog: its items and its sub-categories.</summary>
    [Serializable]
    public class CategoryXmlData
    {
        [XmlAttribute] public string Category { get; set; } = "";
        public List<ItemXmlData> Items { get; set; } = new List<ItemXmlData>();
        public List<CategoryXmlData> SubCategories { get; set; } = new List<CategoryXmlData>();
    }
}
