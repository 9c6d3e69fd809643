// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamOffsetTargetCollection (see stubs/Civil3D): filled by the corridor from its
// targets before each subassembly draws.
namespace Autodesk.Civil.Runtime
{
    public class ParamOffsetTargetCollection : ParamCollection<ParamOffsetTarget, Autodesk.Civil.DatabaseServices.WidthOffsetTarget>
    {
        public ParamOffsetTarget Add(string name, Autodesk.Civil.DatabaseServices.WidthOffsetTarget value) => Put(new ParamOffsetTarget(name, value));
    }
}
