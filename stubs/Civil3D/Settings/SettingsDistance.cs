// Stand-in for Civil 3D's distance format settings (see stubs/Civil3D): precision, rounding, sign and unit.
namespace Autodesk.Civil.Settings
{
    public class SettingsDistance
    {
        internal SettingsDistance(LinearUnitType unit)
        {
            Unit = new Property<LinearUnitType>(unit);
        }

        public Property<int> Precision { get; } = new Property<int>(2);
        public Property<RoundingType> Rounding { get; } = new Property<RoundingType>(RoundingType.RoundNormal);
        public Property<SignType> Sign { get; } = new Property<SignType>(SignType.NegativeSign);
        public Property<LinearUnitType> Unit { get; }
    }
}
