/*
 * Holds the parameters of a cell group draw (point, spacing, buffers, alignment and database
 * locations) and round-trips them through XML with a DrawCellGroup root and one element per
 * property. SerialzeToString writes the XML, and Create reads that same text back into a new
 * instance with equal values.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace Common
{
    [Serializable, XmlRoot("DrawCellGroup")]
    public class DrawCellGroupParams
    {
        [XmlElement("GraphicGroup")] public int GraphicGroup { get; set; }
        [XmlElement("ElementId")] public string ElementId { get; set; }
        [XmlElement("ViewIndex")] public int ViewIndex { get; set; }
        [XmlElement("PointX")] public double PointX { get; set; }
        [XmlElement("PointY")] public double PointY { get; set; }
        [XmlElement("PointZ")] public double PointZ { get; set; }
        [XmlElement("BeginBuffer")] public double BeginBuffer { get; set; }
        [XmlElement("Spacing")] public double Spacing { get; set; }
        [XmlElement("SpacingStyle")] public string SpacingStyle { get; set; }
        [XmlElement("CenterCell")] public string CenterCell { get; set; }
        [XmlElement("CenterOffset")] public double CenterOffset { get; set; }
        [XmlElement("SelectedAlignment")] public string SelectedAlignment { get; set; }
        [XmlElement("AssocAlignment")] public bool AssocAlignment { get; set; }
        [XmlElement("CenterDisplayMember")] public string CenterDisplayMember { get; set; }
        [XmlElement("PayItemDatabaseLocation")] public string PayItemDatabaseLocation { get; set; }
        [XmlElement("AECMergeDatabaseLocation")] public string AECMergeDatabaseLocation { get; set; }

        [XmlElement("AngleType")] public string AngleType { get; set; }


        /// <summary>
        /// StringWriter reports UTF-16, so the XML declaration in the output names utf-16 as its
        /// encoding.
        /// </summary>
        public string SerialzeToString()
        {
            var serializer = new XmlSerializer(typeof(DrawCellGroupParams));
            using (StringWriter writer = new StringWriter())
            {
                serializer.Serialize(writer, this);
                return writer.ToString();
            }
        }

        /// <summary>
        /// Malformed XML or a different root element makes Deserialize throw
        /// InvalidOperationException, and null input throws from StringReader. Elements absent from
        /// the XML leave their defaults: 0, false or null.
        /// </summary>
        public static DrawCellGroupParams Create(string unparsed)
        {
            var serializer = new XmlSerializer(typeof(DrawCellGroupParams));
            using (StringReader reader = new StringReader(unparsed))
            {
                return (DrawCellGroupParams)serializer.Deserialize(reader);
            }
        }
    }
}
