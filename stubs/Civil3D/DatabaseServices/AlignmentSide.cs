// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.AlignmentSide (see stubs/Civil3D): numbered as the
// subassemblies' Side parameter (0 right, 1 left), which they compare with it.
namespace Autodesk.Civil.DatabaseServices
{
    public enum AlignmentSide
    {
        Right = 0,
        Left = 1,
        Both = 2
    }
}
