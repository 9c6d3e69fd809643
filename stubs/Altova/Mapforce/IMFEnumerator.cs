// Stand-in for the Altova MapForce runtime (not served by any registry): the enumerator of a generated sequence.
namespace Altova.Mapforce
{
    public interface IMFEnumerator : System.Collections.IEnumerator, System.IDisposable
    {
        int Position { get; }
    }
}
