// Stand-in for the Altova MapForce runtime (not served by any registry): the core functions generated mappings call
// (names, sequences, node selection, construction of the result tree, strings). Results are real DOM nodes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Altova.Mapforce;
using Altova.Types;

namespace Altova.Functions
{
    public static class Core
    {
        // Owner of the nodes a mapping builds before MFDomWriter copies them into the result document.
        private static readonly XmlDocument scratch = new XmlDocument();

        /// <summary>Caches a sequence, so it can be tested with Exists and read with First without being computed twice.</summary>
        public class SequenceCache : IEnumerable
        {
            private readonly IEnumerable source;
            private List<object> items;

            public SequenceCache(IEnumerable source)
            {
                this.source = source;
            }

            public IEnumerator GetEnumerator()
            {
                if (items == null)
                {
                    items = source.Cast<object>().ToList();
                }
                return items.GetEnumerator();
            }
        }

        /// <summary>A name written "prefix:local" takes the prefix apart.</summary>
        public static QName CreateQName(string name, string namespaceUri)
        {
            int colon = name.IndexOf(':');
            return colon < 0 ? new QName(namespaceUri, "", name) : new QName(namespaceUri, name.Substring(0, colon), name.Substring(colon + 1));
        }

        public static IEnumerable FilterElements(QName name, IMFNode node)
        {
            return SelectChildren(node).Cast<IMFNode>().Where(child => child.NodeKind == MFNodeKind.Element && NodeNameEqual(name, child)).ToList();
        }

        public static IEnumerable FilterAttributes(QName name, IMFNode node)
        {
            List<IMFNode> attributes = new List<IMFNode>();
            if (node.Node.Attributes != null)
            {
                foreach (XmlAttribute attribute in node.Node.Attributes)
                {
                    IMFNode adapted = new DOMDocumentNodeAsMFNodeAdapter(attribute, "");
                    if (NodeNameEqual(name, adapted))
                    {
                        attributes.Add(adapted);
                    }
                }
            }
            return attributes;
        }

        public static IEnumerable SelectChildren(IMFNode node)
        {
            return node.Node.ChildNodes.Cast<XmlNode>().Select(child => (IMFNode)new DOMDocumentNodeAsMFNodeAdapter(child, "")).Where(child => child.NodeKind != MFNodeKind.Other).ToList();
        }

        public static QName NodeName(IMFNode node)
        {
            return new QName(node.Node.NamespaceURI, node.Node.Prefix, node.Node.LocalName);
        }

        public static bool NodeNameEqual(QName name, IMFNode node)
        {
            return node.Node.LocalName == name.LocalName && node.Node.NamespaceURI == name.NamespaceURI;
        }

        /// <summary>The first item; an empty sequence has none and throws.</summary>
        public static object First(IEnumerable sequence)
        {
            foreach (object item in sequence)
            {
                return item;
            }
            throw new InvalidOperationException("The sequence is empty.");
        }

        public static bool Exists(IEnumerable sequence)
        {
            return sequence.Cast<object>().Any();
        }

        public static object Box(object value)
        {
            return value;
        }

        /// <summary>Builds an element from its content: attributes, elements and text (a single value or a sequence of them).</summary>
        public static IMFNode CreateElement(QName name, object content)
        {
            XmlElement element = scratch.CreateElement(name.Prefix, name.LocalName, name.NamespaceURI);
            MFDomWriter.Write(content is IEnumerable sequence && !(content is string) ? sequence : new[] { content }, element);
            return new DOMDocumentNodeAsMFNodeAdapter(element, "");
        }

        public static IMFNode CreateAttribute(QName name, object value)
        {
            XmlAttribute attribute = scratch.CreateAttribute(name.Prefix, name.LocalName, name.NamespaceURI);
            attribute.Value = ItemToString(value);
            return new DOMDocumentNodeAsMFNodeAdapter(attribute, "");
        }

        /// <summary>XPath substring: the characters at 1-based positions p with round(start) &lt;= p &lt; round(start) + round(length).</summary>
        public static string Substring(string text, double start, double length)
        {
            double first = Math.Floor(start + 0.5);
            double end = first + Math.Floor(length + 0.5);
            int from = (int)Math.Max(first, 1);
            int to = (int)Math.Min(end, text.Length + 1);
            return to > from ? text.Substring(from - 1, to - from) : "";
        }

        public static string Concat(string first, string second)
        {
            return first + second;
        }

        internal static string ItemToString(object item)
        {
            switch (item)
            {
                case IMFNode node: return CoreTypes.NodeToString(node);
                case bool flag: return CoreTypes.BooleanToString(flag);
                case decimal number: return CoreTypes.DecimalToString(number);
                default: return Convert.ToString(item, System.Globalization.CultureInfo.InvariantCulture);
            }
        }
    }
}
