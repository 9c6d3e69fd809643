// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamOffsetTarget (see stubs/Civil3D): a target the corridor mapped to a logical name.
namespace Autodesk.Civil.Runtime
{
    public class ParamOffsetTarget : Param<Autodesk.Civil.DatabaseServices.WidthOffsetTarget>
    {
        public ParamOffsetTarget(string name, Autodesk.Civil.DatabaseServices.WidthOffsetTarget value) : base(name, value) { }
    }
}
