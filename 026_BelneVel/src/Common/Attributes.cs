using System.Linq;

namespace Common
{
    /// <summary>
    /// This is the database stuff. Will be returned from the database.
    /// These are all DataGrid editable. The others displayed in the grid are calculated locally.
    /// </summary>
    public class Attributes
    {
        /// <summary>
        /// The name is matched when this is serialized, so changing its case breaks data binding
        /// and loading.
        /// </summary>
        public string Id { get; set; } // Uppercase "Id". Don't change this.
        public string Description { get; set; }
        public string Layer { get; set; }
        public string Block { get; set; }
        public string BlockScale { get; set; }
        public string BlockLibrary { get; set; }
        public string ComputeMethod { get; set; }
        public string ComputeMethodType { get; set; }
        public string Design { get; set; }

        /// <summary>
        /// In XML the array is written as an "Adhocs" element that holds one "Adhoc" element for
        /// each entry.
        /// </summary>
        [System.Xml.Serialization.XmlArray("Adhocs")]
        [System.Xml.Serialization.XmlArrayItem("Adhoc")]
        public Adhoc[] adhoc { get; set; }

        public string QuantityFactor { get; set; }

    } // end class
}
