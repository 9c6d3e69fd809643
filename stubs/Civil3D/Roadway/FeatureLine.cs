// Stand-in for Civil 3D's Autodesk.Civil.Roadway.DatabaseServices.FeatureLine (see stubs/Civil3D): a corridor feature line,
// the corridor's points of one code joined station by station.
using System.Collections.Generic;

namespace Autodesk.Civil.Roadway.DatabaseServices
{
    public class FeatureLine
    {
        internal FeatureLine(string codeName, List<FeatureLinePoint> points)
        {
            CodeName = codeName;
            FeatureLinePoints = points;
        }

        public string CodeName { get; }
        public IList<FeatureLinePoint> FeatureLinePoints { get; }
    }
}
