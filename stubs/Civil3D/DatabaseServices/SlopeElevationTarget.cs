// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SlopeElevationTarget (see stubs/Civil3D): a profile that a
// subassembly's elevation follows. On the profile's own alignment the elevation is the profile's at the station; on
// another baseline it is taken where the square to that baseline crosses the profile's alignment on the given side.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public class SlopeElevationTarget
    {
        public SlopeElevationTarget(ObjectId targetId)
        {
            TargetId = targetId;
        }

        public ObjectId TargetId { get; }

        public double GetElevation(ObjectId alignmentId, double station) => GetElevation(alignmentId, station, AlignmentSide.Both);

        public double GetElevation(ObjectId alignmentId, double station, AlignmentSide side)
        {
            var profile = (Profile)TargetId.GetObject(OpenMode.ForRead);
            if (profile.AlignmentId == alignmentId) return profile.ElevationAt(station);
            double x = 0, y = 0, targetStation = 0, offset = 0;
            new WidthOffsetTarget(profile.AlignmentId).GetDistanceToAlignment(alignmentId, station, side, ref x, ref y);
            ((Alignment)profile.AlignmentId.GetObject(OpenMode.ForRead)).StationOffset(x, y, ref targetStation, ref offset);
            return profile.ElevationAt(targetStation);
        }
    }
}
