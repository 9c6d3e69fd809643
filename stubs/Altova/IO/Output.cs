// Stand-in for the Altova MapForce runtime (not served by any registry): the target of a mapping (here always a stream).
namespace Altova.IO
{
    public class Output
    {
        public enum OutputType { Stream, XmlDocument }

        public Output(System.IO.Stream stream)
        {
            Type = OutputType.Stream;
            Stream = stream;
        }

        public OutputType Type { get; }
        public System.IO.Stream Stream { get; }
        public System.Xml.XmlDocument Document { get; }

        public void Close()
        {
            Stream.Close();
        }
    }
}
