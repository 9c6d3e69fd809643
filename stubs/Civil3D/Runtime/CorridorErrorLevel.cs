// Stand-in for Civil 3D's Autodesk.Civil.Runtime.CorridorErrorLevel (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public enum CorridorErrorLevel
    {
        Information = 0,
        Warning = 1,
        Error = 2
    }
}
