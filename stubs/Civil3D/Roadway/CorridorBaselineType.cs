// Stand-in for Civil 3D's Autodesk.Civil.Roadway.DatabaseServices.CorridorBaselineType (see stubs/Civil3D).
namespace Autodesk.Civil.Roadway.DatabaseServices
{
    public enum CorridorBaselineType
    {
        Main = 0,
        Offset = 1
    }
}
