/*
 * Declares two enumerations of curve kinds, each with Unspecified first as its default value.
 */
namespace TordaVel
{
    public enum SubTypeCodeEnum { Unspecified, Line, Arc, TessCrv, Ellipse }

    public enum TypeCodeEnum { Unspecified, Line, Arc, Polyline, Polyline2D, Polyline3D, Spline, Alignment, FeatureLine, Figure, Ellipse, UnspecifiedCurve }
}
