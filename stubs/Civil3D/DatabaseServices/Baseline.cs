// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Baseline (see stubs/Civil3D): a corridor's baseline (its
// alignment and profile), its regions and feature lines; the stand-in's corridor has one of each (see Corridor).
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public class Baseline
    {
        private readonly Corridor corridor;

        internal Baseline(Corridor corridor)
        {
            this.corridor = corridor;
            BaselineRegions = new List<BaselineRegion> { new BaselineRegion(corridor) };
        }

        public ObjectId AlignmentId => corridor.AlignmentId;
        public ObjectId ProfileId => corridor.ProfileId;
        public ObjectId CorridorId => corridor.ObjectId;
        public CorridorBaselineType BaselineType => CorridorBaselineType.Main;
        public List<BaselineRegion> BaselineRegions { get; }
        public Autodesk.Civil.Roadway.DatabaseServices.BaselineFeatureLines MainBaselineFeatureLines => corridor.FeatureLines();
    }
}
