// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamStringCollection (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamStringCollection : ParamCollection<ParamString, string>
    {
        public ParamString Add(string name, string value) => Put(new ParamString(name, value));
    }
}
