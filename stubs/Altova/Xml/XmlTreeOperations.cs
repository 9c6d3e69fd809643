// Stand-in for the Altova MapForce runtime (not served by any registry): loads a mapping's source document and saves
// its result.
using System.Text;
using System.Xml;

namespace Altova.Xml
{
    public static class XmlTreeOperations
    {
        public static XmlDocument LoadDocument(IO.Input input)
        {
            XmlDocument document = new XmlDocument();
            document.Load(input.Stream);
            return document;
        }

        public static void SaveDocument(XmlDocument document, IO.Output output, string encoding, bool bigEndian, bool writeBOM, bool prettyPrint)
        {
            if (output.Type == IO.Output.OutputType.XmlDocument)
            {
                return;
            }
            Encoding textEncoding = encoding.ToUpperInvariant() == "UTF-8" ? new UTF8Encoding(writeBOM) : Encoding.GetEncoding(encoding);
            XmlWriterSettings settings = new XmlWriterSettings { Encoding = textEncoding, Indent = prettyPrint, CloseOutput = false };
            using (XmlWriter writer = XmlWriter.Create(output.Stream, settings))
            {
                document.Save(writer);
            }
            output.Stream.Flush();
        }
    }
}
