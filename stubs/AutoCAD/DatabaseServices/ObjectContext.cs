// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContext (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class ObjectContext
    {
        public virtual string Name { get; set; }
    }
}
