// Stand-in for the Altova MapForce runtime (not served by any registry): a mapping target written to a file.
namespace Altova.IO
{
    public class FileOutput : Output
    {
        public FileOutput(string filename) : base(System.IO.File.Create(filename))
        {
        }
    }
}
