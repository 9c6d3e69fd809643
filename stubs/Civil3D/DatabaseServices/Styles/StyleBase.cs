// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.StyleBase (see stubs/Civil3D): a named style. The drawing's
// styles are kept in the named-objects dictionary under AECC_STYLES; in the drawing file:
// <DBDictionary key="AECC_STYLES"><SampleLineStyle key="1" name="Geotech"/><SectionStyle key="2" name="..."/></DBDictionary>.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public abstract class StyleBase : DBObject
    {
        public string Name { get; set; } = "";

        public ObjectId Id => ObjectId;

        /// <summary>The ids of the working drawing's styles of kind T, in the order the drawing holds them.</summary>
        internal static IEnumerable<ObjectId> IdsOf<T>() where T : StyleBase
        {
            Database db = HostApplicationServices.WorkingDatabase;
            var named = (DBDictionary)db.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead);
            if (!named.Contains("AECC_STYLES")) return new ObjectId[0];
            var styles = (DBDictionary)named.GetAt("AECC_STYLES").GetObject(OpenMode.ForRead);
            return styles.Select(e => e.Value).Where(id => id.GetObject(OpenMode.ForRead) is T).ToList();
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
        }
    }
}
