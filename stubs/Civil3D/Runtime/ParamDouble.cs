// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamDouble (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamDouble : Param<double>
    {
        public ParamDouble(string name, double value) : base(name, value) { }
    }
}
