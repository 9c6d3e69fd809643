// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Surface (see stubs/Civil3D): the base of the surfaces, by name.
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Surface : Entity
    {
        public string Name { get; set; } = "";
    }
}
