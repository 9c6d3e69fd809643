using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>
    /// One pay item of the Entity Manager catalog: what it is, how its quantity is computed, and the layer or block it is
    /// drawn with. Every text field starts as "" (the palette filters call ToLower on them).
    /// </summary>
    [Serializable]
    public class ItemXmlData
    {
        public string ItemName { get; set; } = "";
        public string ItemDescription { get; set; } = "";
        public string PayItemId { get; set; } = "";
        public string PayItemDescription { get; set; } = "";
        public string UnitOfMeasure { get; set; } = "";
        public string ComputeMethod { get; set; } = "";
        public string ComputeMethod3D { get; set; } = "";
        public string ComputeMethodDescription { get; set; } = "";
        public string Block { get; set; } = "";
        public string BlockScale { get; set; } = "";
        public string Layer { get; set; } = "";
        public string Color { get; set; } = "";
        public string LineType { get; set; } = "";
        public string LineWeight { get; set; } = "";
        public string Angle { get; set; } = "";
        public string Attribute { get; set; } = "";
        public string Class { get; set; } = "";
        public string Quantity { get; set; } = "";
        public string TreeViewFullPath { get; set; } = "";
        public bool Placeable { get; set; }
        public List<AdhocXmlData> Adhocs { get; set; } = new List<AdhocXmlData>();
    }
}
