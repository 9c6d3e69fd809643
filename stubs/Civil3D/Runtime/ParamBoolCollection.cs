// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamBoolCollection (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamBoolCollection : ParamCollection<ParamBool, bool>
    {
        public ParamBool Add(string name, bool value) => Put(new ParamBool(name, value));
    }
}
