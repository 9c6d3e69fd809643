// Stand-in for the Altova MapForce runtime (not served by any registry): a mapping source read from a file.
namespace Altova.IO
{
    public class FileInput : StreamInput
    {
        public FileInput(string filename) : base(System.IO.File.OpenRead(filename), filename)
        {
        }
    }
}
