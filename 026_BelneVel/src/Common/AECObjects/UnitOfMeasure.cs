/*
 * Maps a UnitOfMeasure XML element whose units attribute gives a pay item's unit.
 */
using System.Runtime.CompilerServices;
using System.Xml.Serialization;

namespace Common.AECObjects
{
    public class UnitOfMeasure
    {
        [XmlAttribute()]
        public string units { get; set; }
        public UnitOfMeasure() { }
    }

}
