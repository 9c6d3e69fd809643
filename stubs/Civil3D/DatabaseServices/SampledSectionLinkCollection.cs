// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SampledSectionLinkCollection (see stubs/Civil3D): a surface
// sampled across a section, its links in order from the first offset to the last.
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Autodesk.Civil.DatabaseServices
{
    public class SampledSectionLinkCollection : ReadOnlyCollection<SampledSectionLink>
    {
        internal SampledSectionLinkCollection(IList<SampledSectionLink> links) : base(links) { }
    }
}
