// Stand-in for Civil 3D's COM object Autodesk.AECC.Interop.Land.AeccDatabase (see stubs/Civil3D): AddEvent puts a message
// in Civil 3D's event viewer; here the event viewer is the command line: "[Event Viewer] <type> <source>: <message>".
namespace Autodesk.AECC.Interop.Land
{
    public class AeccDatabase
    {
        public void AddEvent(AeccEventMessageType type, string source, string message) =>
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(
                "\n[Event Viewer] " + type.ToString().Replace("aeccEventMessageType", "") + " " + source + ": " + message);
    }
}
