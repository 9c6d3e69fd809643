// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SectionSourceCollection (see stubs/Civil3D).
using System.Collections.Generic;

namespace Autodesk.Civil.DatabaseServices
{
    public class SectionSourceCollection : List<SectionSource>
    {
    }
}
