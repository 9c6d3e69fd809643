// Stand-in for Civil 3D's Autodesk.Civil.Roadway.DatabaseServices.BaselineFeatureLines (see stubs/Civil3D): a baseline's
// feature lines, one collection per code.
using System.Collections.Generic;

namespace Autodesk.Civil.Roadway.DatabaseServices
{
    public class BaselineFeatureLines
    {
        internal BaselineFeatureLines(IList<FeatureLineCollection> map)
        {
            FeatureLineCollectionMap = map;
        }

        public IList<FeatureLineCollection> FeatureLineCollectionMap { get; }
    }
}
