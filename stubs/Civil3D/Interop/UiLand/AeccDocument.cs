// Stand-in for Civil 3D's COM object Autodesk.AECC.Interop.UiLand.AeccDocument (see stubs/Civil3D): its database.
namespace Autodesk.AECC.Interop.UiLand
{
    public class AeccDocument
    {
        public Autodesk.AECC.Interop.Land.AeccDatabase Database { get; } = new Autodesk.AECC.Interop.Land.AeccDatabase();
    }
}
