// Stand-in for Civil 3D's Autodesk.Civil.Roadway.DatabaseServices.Baseline (see stubs/Civil3D): a corridor's baseline (the
// stand-in's corridors have one, the main one) and its feature lines.
namespace Autodesk.Civil.Roadway.DatabaseServices
{
    public class Baseline
    {
        internal Baseline(BaselineFeatureLines featureLines)
        {
            MainBaselineFeatureLines = featureLines;
        }

        public CorridorBaselineType BaselineType => CorridorBaselineType.Main;
        public BaselineFeatureLines MainBaselineFeatureLines { get; }
    }
}
