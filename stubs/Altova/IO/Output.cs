// Stand-in for the Altova MapForce runtime (not served by any registry): the target of a mapping, a stream or an
// XmlDocument that the mapping fills.
namespace Altova.IO
{
    public class Output
    {
        public enum OutputType { Stream, XmlDocument }

        public Output(System.IO.Stream stream, string filename = "")
        {
            Type = OutputType.Stream;
            Stream = stream;
            Filename = filename;
        }

        public Output(System.Xml.XmlDocument document)
        {
            Type = OutputType.XmlDocument;
            Document = document;
        }

        public OutputType Type { get; }
        public System.IO.Stream Stream { get; }
        public System.Xml.XmlDocument Document { get; }
        public string Filename { get; }

        public void Close()
        {
            Stream?.Close();
        }
    }
}
