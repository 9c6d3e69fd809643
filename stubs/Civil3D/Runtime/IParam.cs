// Stand-in for Civil 3D's Autodesk.Civil.Runtime.IParam (see stubs/Civil3D): one named subassembly parameter.
namespace Autodesk.Civil.Runtime
{
    public interface IParam
    {
        string Name { get; }
        string DisplayName { get; set; }
        ParamAccessType Access { get; set; }
    }
}
