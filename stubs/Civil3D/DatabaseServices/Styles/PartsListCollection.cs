// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.PartsListCollection (see stubs/Civil3D): the drawing's parts
// lists; a name not there throws, as in Civil 3D.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class PartsListCollection
    {
        public ObjectId this[string name] =>
            Refs.ModelSpace<PartsList>(HostApplicationServices.WorkingDatabase).FirstOrDefault(p => p.Name == name)?.ObjectId ??
            throw new Exception(ErrorStatus.KeyNotFound, "no parts list named " + name);
    }
}
