// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.SampleLineStyleCollection (see stubs/Civil3D): the ids of the working
// drawing's SampleLineStyles.
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class SampleLineStyleCollection : IEnumerable<ObjectId>
    {
        public IEnumerator<ObjectId> GetEnumerator() => StyleBase.IdsOf<SampleLineStyle>().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
