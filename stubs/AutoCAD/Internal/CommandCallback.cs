// Stand-in for AutoCAD's Autodesk.AutoCAD.Internal.CommandCallback (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.Internal
{
    public delegate void CommandCallback();
}
