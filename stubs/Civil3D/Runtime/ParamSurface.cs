// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamSurface (see stubs/Civil3D): a target the corridor mapped to a logical name.
namespace Autodesk.Civil.Runtime
{
    public class ParamSurface : Param<Autodesk.AutoCAD.DatabaseServices.ObjectId>
    {
        public ParamSurface(string name, Autodesk.AutoCAD.DatabaseServices.ObjectId value) : base(name, value) { }
    }
}
