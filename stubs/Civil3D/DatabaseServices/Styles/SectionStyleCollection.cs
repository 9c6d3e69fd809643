// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.SectionStyleCollection (see stubs/Civil3D): the ids of the working
// drawing's SectionStyles.
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class SectionStyleCollection : IEnumerable<ObjectId>
    {
        public IEnumerator<ObjectId> GetEnumerator() => StyleBase.IdsOf<SectionStyle>().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
