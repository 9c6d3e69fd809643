// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.UserInputControls (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.EditorInput
{
    [Flags]
    public enum UserInputControls
    {
        Default = 0,
        NoZeroResponseAccepted = 1,
        NoNegativeResponseAccepted = 2,
        DoNotEchoCancelForCtrlC = 4,
        DoNotUpdateLastPoint = 8,
        NoDwgLimitsChecking = 16,
        NullResponseAccepted = 32,
        AcceptMouseUpAsPoint = 64,
        Accept3dCoordinates = 128,
        GovernedByOrthoMode = 256,
        GovernedByUCSDetect = 512,
        AnyBlankTerminatesInput = 1024
    }
}
