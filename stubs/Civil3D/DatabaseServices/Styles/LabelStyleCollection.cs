// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleCollection (see stubs/Civil3D): the ids of the
// label styles of one kind (the stand-in's drawings hold none yet).
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleCollection : List<ObjectId>
    {
    }
}
