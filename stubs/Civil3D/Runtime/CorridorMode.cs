// Stand-in for Civil 3D's Autodesk.Civil.Runtime.CorridorMode (see stubs/Civil3D). Preview, Drawing and
// CorridorModeComputeDefaultTargets are named by the parts; Drawing is the corridor's own build, the same as Design.
namespace Autodesk.Civil.Runtime
{
    public enum CorridorMode
    {
        None = 0,
        Layout = 1,
        Design = 2,
        Drawing = 2,
        Preview = 3,
        CorridorModeComputeDefaultTargets = 4
    }
}
