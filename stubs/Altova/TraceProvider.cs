// Stand-in for the Altova MapForce runtime (not served by any registry): base class of generated mappings and value maps.
namespace Altova
{
    public class TraceProvider
    {
        protected void WriteTrace(string info)
        {
            System.Diagnostics.Trace.Write(info);
        }
    }
}
