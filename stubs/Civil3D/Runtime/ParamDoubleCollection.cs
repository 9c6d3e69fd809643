// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamDoubleCollection (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamDoubleCollection : ParamCollection<ParamDouble, double>
    {
        public ParamDouble Add(string name, double value) => Put(new ParamDouble(name, value));
    }
}
