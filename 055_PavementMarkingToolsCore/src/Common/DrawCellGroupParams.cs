/*
 * Holds one set of drawing parameters (an insertion point, buffer, spacing, cell and alignment
 * names, and two database paths) as a plain property bag that round-trips through XML.
 * SerialzeToString writes the current instance to an XML string, and Create rebuilds a new
 * instance from such a string.
 */
using System;
using System.Xml.Serialization;
using System.IO;
using System.Windows;

namespace Common
{
    /// <summary>
    /// The root element is written as DrawCellGroup, so Create accepts only XML whose root has that
    /// name.
    /// </summary>
    [Serializable]
    [XmlRootAttribute("DrawCellGroup")]
    public class DrawCellGroupParams
    {

        /// <summary>
        /// XmlSerializer needs this public parameterless constructor to build instances when
        /// deserializing.
        /// </summary>
        public DrawCellGroupParams() { }

        [XmlElement(ElementName = "GraphicGroup")]
        public int GraphicGroup { get; set; }

        [XmlElement(ElementName = "ElementId")]
        public string ElementId { get; set; }

        [XmlElement(ElementName = "ViewIndex")]
        public int ViewIndex { get; set; }

        [XmlElement(ElementName = "PointX")]
        public double PointX { get; set; }

        [XmlElement(ElementName = "PointY")]
        public double PointY { get; set; }

        [XmlElement(ElementName = "PointZ")]
        public double PointZ { get; set; }

        [XmlElement(ElementName = "BeginBuffer")]
        public double BeginBuffer { get; set; }

        [XmlElement(ElementName = "Spacing")]
        public double Spacing { get; set; }

        [XmlElement(ElementName = "SpacingStyle")]
        public string SpacingStyle { get; set; }

        [XmlElement(ElementName = "CenterCell")]
        public string CenterCell { get; set; }

        [XmlElement(ElementName = "CenterOffset")]
        public double CenterOffset { get; set; }

        [XmlElement(ElementName = "SelectedAlignment")]
        public string SelectedAlignment { get; set; }

        [XmlElement(ElementName = "AssocAlignment")]
        public bool AssocAlignment { get; set; }

        [XmlElement(ElementName = "CenterDisplayMember")]
        public string CenterDisplayMember { get; set; }

        [XmlElement(ElementName = "PayItemDatabaseLocation")]
        public string PayItemDatabaseLocation { get; set; }

        [XmlElement(ElementName = "AECMergeDatabaseLocation")]
        public string AECMergeDatabaseLocation { get; set; }

        [XmlElement(ElementName = "AngleType")]
        public string AngleType { get; set; }

        public string SerialzeToString()
        {
            // A new serializer is built on each call; every property is written as an element with
            // the same name as the property.
            XmlSerializer XMLPayItem = new XmlSerializer(typeof(DrawCellGroupParams));

            using (StringWriter textWriter = new StringWriter())
            {
                XMLPayItem.Serialize(textWriter, this);
                return textWriter.ToString();
            }
        }

        /// <summary>
        /// Elements missing from the XML leave their properties at defaults (0, null or false);
        /// malformed XML or a different root element makes Deserialize throw
        /// InvalidOperationException.
        /// </summary>
        public static DrawCellGroupParams Create(string unparsed)
        {
            XmlSerializer XMLPayItem = new XmlSerializer(typeof(DrawCellGroupParams));

            using (StringReader textReader = new StringReader(unparsed))
            {
                return (DrawCellGroupParams)XMLPayItem.Deserialize(textReader);
            }
        }
    }
}
