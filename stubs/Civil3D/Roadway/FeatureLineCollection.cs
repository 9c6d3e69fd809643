// Stand-in for Civil 3D's Autodesk.Civil.Roadway.DatabaseServices.FeatureLineCollection (see stubs/Civil3D): the feature lines
// of one code.
using System.Collections.ObjectModel;

namespace Autodesk.Civil.Roadway.DatabaseServices
{
    public class FeatureLineCollection : Collection<FeatureLine>
    {
    }
}
