// Stand-in for Civil 3D's COM interop enum Autodesk.AECC.Interop.Land.AeccEventMessageType (see stubs/Civil3D): the kinds of
// messages of Civil 3D's event viewer.
namespace Autodesk.AECC.Interop.Land
{
    public enum AeccEventMessageType
    {
        aeccEventMessageTypeInformation = 1,
        aeccEventMessageTypeWarning = 2,
        aeccEventMessageTypeError = 3
    }
}
