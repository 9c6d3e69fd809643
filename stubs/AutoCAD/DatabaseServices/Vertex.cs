// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Vertex (see stubs/AutoCAD): the base of polyline vertices.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Vertex : Entity
    {
    }
}
