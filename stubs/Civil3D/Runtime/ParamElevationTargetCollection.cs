// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamElevationTargetCollection (see stubs/Civil3D): filled by the corridor from its
// targets before each subassembly draws.
namespace Autodesk.Civil.Runtime
{
    public class ParamElevationTargetCollection : ParamCollection<ParamElevationTarget, Autodesk.Civil.DatabaseServices.SlopeElevationTarget>
    {
        public ParamElevationTarget Add(string name, Autodesk.Civil.DatabaseServices.SlopeElevationTarget value) => Put(new ParamElevationTarget(name, value));
    }
}
