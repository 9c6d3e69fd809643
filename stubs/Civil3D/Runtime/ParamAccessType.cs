// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamAccessType (see stubs/Civil3D); DisplayOnly and ReadOnly are named
// by the parts.
namespace Autodesk.Civil.Runtime
{
    public enum ParamAccessType
    {
        None = 0,
        Input = 1,
        Output = 2,
        InputAndOutput = 3,
        DisplayOnly = 4,
        ReadOnly = 5
    }
}
