// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.BlockScaling (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum BlockScaling
    {
        Any = 0,
        Uniform = 1
    }
}
