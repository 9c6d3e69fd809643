// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.AnnotativeStates (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum AnnotativeStates
    {
        False = 0,
        True = 1,
        NotApplicable = 2
    }
}
