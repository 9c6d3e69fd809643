// Stand-in for the Altova MapForce runtime (not served by any registry): a sequence of exactly one item.
namespace Altova.Mapforce
{
    public class MFSingletonSequence : System.Collections.IEnumerable
    {
        private readonly object item;

        public MFSingletonSequence(object item)
        {
            this.item = item;
        }

        public System.Collections.IEnumerator GetEnumerator()
        {
            return new object[] { item }.GetEnumerator();
        }
    }
}
