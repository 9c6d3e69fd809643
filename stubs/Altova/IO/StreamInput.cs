// Stand-in for the Altova MapForce runtime (not served by any registry): a mapping source read from a stream.
namespace Altova.IO
{
    public class StreamInput : Input
    {
        public StreamInput(System.IO.Stream stream, string filename = "") : base(stream, filename)
        {
        }

        public static Input createInput(string filename)
        {
            return new FileInput(filename);
        }
    }
}
