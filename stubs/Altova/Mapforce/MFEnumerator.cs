// Stand-in for the Altova MapForce runtime (not served by any registry): releases an enumerator a mapping opened.
namespace Altova.Mapforce
{
    public static class MFEnumerator
    {
        public static void Dispose(System.Collections.IEnumerator enumerator)
        {
            (enumerator as System.IDisposable)?.Dispose();
        }
    }
}
