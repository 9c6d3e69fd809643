// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmLockStatus (see stubs/SheetSet).
namespace ACSMCOMPONENTS25Lib
{
    public enum AcSmLockStatus
    {
        AcSmLockStatus_UnLocked = 0,
        AcSmLockStatus_Locked_Local = 1,
        AcSmLockStatus_Locked_Remote = 2,
        AcSmLockStatus_Locked_ReadOnly = 4,
        AcSmLockStatus_Locked_NotConnected = 8,
        AcSmLockStatus_Locked_AccessDenied = 16
    }
}
