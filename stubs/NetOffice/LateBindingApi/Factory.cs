// Stand-in for NetOffice's LateBindingApi.Core.Factory (see stubs/NetOffice): there is no COM type library to scan here,
// the workbooks are read and written by NPOI, so there is nothing to set up.
namespace LateBindingApi.Core
{
    public static class Factory
    {
        public static void Initialize() { }
    }
}
