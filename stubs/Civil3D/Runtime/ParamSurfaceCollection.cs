// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamSurfaceCollection (see stubs/Civil3D): filled by the corridor from its
// targets before each subassembly draws.
namespace Autodesk.Civil.Runtime
{
    public class ParamSurfaceCollection : ParamCollection<ParamSurface, Autodesk.AutoCAD.DatabaseServices.ObjectId>
    {
        public ParamSurface Add(string name, Autodesk.AutoCAD.DatabaseServices.ObjectId value) => Put(new ParamSurface(name, value));
    }
}
