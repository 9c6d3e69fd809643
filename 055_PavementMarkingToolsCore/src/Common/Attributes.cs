/*
 * Carries a pay item's settings as strings read from an Attributes XML element: identity,
 * description, layer, block name, scale and library, compute method, design, quantity factor and
 * Adhoc entries.
 */
using System.Xml.Serialization;

namespace Common
{
    public class Attributes
    {
        public string Id { get; set; }
        public string Description { get; set; }
        public string Layer { get; set; }
        public string Block { get; set; }
        public string BlockScale { get; set; }
        public string BlockLibrary { get; set; }
        public string ComputeMethod { get; set; }
        public string ComputeMethodType { get; set; }
        public string Design { get; set; }

        /// <summary>
        /// Block.SetXData checks this for null before writing each entry.
        /// </summary>
        [XmlArrayItem("Adhoc"), XmlArray("Adhocs")]
        public Adhoc[] adhoc { get; set; }


        public string QuantityFactor { get; set; }


        public Attributes()
        { }
    }
}
