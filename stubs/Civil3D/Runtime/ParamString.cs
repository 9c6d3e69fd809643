// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamString (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamString : Param<string>
    {
        public ParamString(string name, string value) : base(name, value) { }
    }
}
