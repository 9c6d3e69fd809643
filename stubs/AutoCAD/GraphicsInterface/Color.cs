// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.Color (see stubs/AutoCAD): only the type, which a part names in
// an alias; nothing calls its members.
namespace Autodesk.AutoCAD.GraphicsInterface
{
    public struct Color
    {
    }
}
