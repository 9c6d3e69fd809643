// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamLong (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamLong : Param<int>
    {
        public ParamLong(string name, int value) : base(name, value) { }
    }
}
