// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.IPoint (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices
{
    public interface IPoint
    {
        double Offset { get; set; }
        double Elevation { get; set; }
        CodeCollection Codes { get; }
    }
}
