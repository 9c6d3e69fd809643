// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamBool (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamBool : Param<bool>
    {
        public ParamBool(string name, bool value) : base(name, value) { }
    }
}
