using System.Globalization;
using System.Xml;

namespace BelneVel
{
    /// <summary>
    /// Reads attributes of the first node an XPath finds.
    /// </summary>
    public static class XmlUtility
    {
        /// <summary>
        /// Null when the node or the attribute is missing.
        /// </summary>
        public static string GetAttributeValue(XmlDocument doc, string xpath, string attribute)
        {
            return doc.SelectSingleNode(xpath)?.Attributes?[attribute]?.Value;
        }

        /// <summary>
        /// The attribute as a number, or the fallback when it is missing or not a number.
        /// </summary>
        public static double GetAttributeValueAsDouble(XmlDocument doc, string xpath, string attribute, double fallback)
        {
            return double.TryParse(GetAttributeValue(doc, xpath, attribute), NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : fallback;
        }
    }
}
