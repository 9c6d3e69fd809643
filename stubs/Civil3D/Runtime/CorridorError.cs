// Stand-in for Civil 3D's Autodesk.Civil.Runtime.CorridorError (see stubs/Civil3D): the members the parts name, numbered
// as error results from 0x80040001 up (the parts also pass such numbers cast to this type).
namespace Autodesk.Civil.Runtime
{
    public enum CorridorError
    {
        Ignore = 0,
        BadCalculation = unchecked((int)0x80040001),
        LogicalNameNotFound,
        Informational,
        TargetNotFound,
        ShapeError,
        InvalidApplicabilityFailMsg,
        InvalidApplicabilityPassMsg,
        ValueShouldNotBeLessThanOrEqualToZero,
        UnsupportedOptions,
        TransitionWarning,
        StopProcessing,
        PointMarkerError,
        ParameterNotFound,
        FailedOperation,
        ContextFailMsg,
        CalculatedValueForceNegative
    }
}
