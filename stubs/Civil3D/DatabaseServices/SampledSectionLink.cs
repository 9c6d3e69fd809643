// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SampledSectionLink (see stubs/Civil3D): one straight piece of a
// surface sampled across a section, offsets from the baseline and absolute elevations.
namespace Autodesk.Civil.DatabaseServices
{
    public class SampledSectionLink
    {
        internal SampledSectionLink(double startOffset, double startElevation, double endOffset, double endElevation)
        {
            StartPointOffset = startOffset;
            StartPointElevation = startElevation;
            EndPointOffset = endOffset;
            EndPointElevation = endElevation;
        }

        public double StartPointOffset { get; }
        public double StartPointElevation { get; }
        public double EndPointOffset { get; }
        public double EndPointElevation { get; }
    }
}
