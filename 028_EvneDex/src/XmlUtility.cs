using System.Xml;

namespace EvneDex
{
    internal static class XmlUtility
    {
        /// <summary>
        /// The inner text of the first node the XPath selects, or "" when it selects none.
        /// </summary>
        public static string GetInnerText(XmlDocument document, string xpath)
        {
            XmlNode node = document.SelectSingleNode(xpath);
            return node == null ? "" : node.InnerText;
        }
    }
}
