// Stand-in for the Altova MapForce runtime (not served by any registry): the source of a mapping.
namespace Altova.IO
{
    public abstract class Input
    {
        protected Input(System.IO.Stream stream, string filename)
        {
            Stream = stream;
            Filename = filename;
        }

        public System.IO.Stream Stream { get; }
        public string Filename { get; }

        public void Close()
        {
            Stream.Close();
        }
    }
}
