// Stand-in for the Altova MapForce runtime (not served by any registry): the empty sequence.
namespace Altova.Mapforce
{
    public class MFEmptySequence : System.Collections.IEnumerable
    {
        public static readonly MFEmptySequence Instance = new MFEmptySequence();

        public System.Collections.IEnumerator GetEnumerator()
        {
            return new object[0].GetEnumerator();
        }
    }
}
