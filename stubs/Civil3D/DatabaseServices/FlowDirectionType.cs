// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.FlowDirectionType (see stubs/Civil3D): which way a pipe flows.
namespace Autodesk.Civil.DatabaseServices
{
    public enum FlowDirectionType
    {
        Bidirectional = 0,
        StartToEnd = 1,
        EndToStart = 2,
        BySlope = 3
    }
}
