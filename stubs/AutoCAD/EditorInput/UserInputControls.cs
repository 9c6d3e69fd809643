// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.UserInputControls (see stubs/AutoCAD): NullResponseAccepted lets
// Enter end a jig's prompt; the others are kept for the callers.
namespace Autodesk.AutoCAD.EditorInput
{
    [System.Flags]
    public enum UserInputControls
    {
        Default = 0,
        GovernedByOrthoMode = 1,
        NullResponseAccepted = 2,
        DontEchoCancelForCtrlC = 4,
        DontUpdateLastPoint = 8,
        NoDwgLimitsChecking = 16,
        NoZeroResponseAccepted = 32,
        NoNegativeResponseAccepted = 64,
        Accept3dCoordinates = 128,
        AcceptMouseUpAsPoint = 256,
        AnyBlankTerminatesInput = 512,
        GovernedByUCSDetect = 4096
    }
}
