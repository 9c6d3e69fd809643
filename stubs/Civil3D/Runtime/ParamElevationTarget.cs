// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamElevationTarget (see stubs/Civil3D): a target the corridor mapped to a logical name.
namespace Autodesk.Civil.Runtime
{
    public class ParamElevationTarget : Param<Autodesk.Civil.DatabaseServices.SlopeElevationTarget>
    {
        public ParamElevationTarget(string name, Autodesk.Civil.DatabaseServices.SlopeElevationTarget value) : base(name, value) { }
    }
}
