using Autodesk.AutoCAD.DatabaseServices;

namespace PlaceBlockGroupCore.Drawing
{
    public static class DrawPatternUtility
    {
        /// <summary>
        /// A pattern needs a picked curve (or an alignment's base curve) with some length. curveSelectType names the
        /// curve's kind; errorMessage says what is wrong when false is returned.
        /// </summary>
        public static bool TryValidateDrawableCurve(Curve? curve, out string? curveSelectType, out string? errorMessage)
        {
            curveSelectType = curve?.GetType().Name;
            errorMessage = null;
            if (curve == null || curve.IsErased)
            {
                errorMessage = "Select an entity or an alignment before placing the pattern.";
                return false;
            }
            if (curve.GetDistanceAtParameter(curve.EndParam) <= 0)
            {
                errorMessage = "The selected " + curveSelectType + " has no length.";
                return false;
            }
            return true;
        }
    }
}
