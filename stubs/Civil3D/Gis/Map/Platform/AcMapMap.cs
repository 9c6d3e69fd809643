// Stand-in for Map 3D's Autodesk.Gis.Map.Platform.AcMapMap (see stubs/Civil3D): the map of the active drawing, whose
// coordinate system is the one of the drawing's geographic location ("" when the drawing has none).
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Gis.Map.Platform
{
    public class AcMapMap
    {
        private readonly Database database;

        private AcMapMap(Database database)
        {
            this.database = database;
        }

        public static AcMapMap GetCurrentMap() => new AcMapMap(HostApplicationServices.WorkingDatabase);

        public string CoordinateSystemId
        {
            get
            {
                using (Transaction tr = database.TransactionManager.StartOpenCloseTransaction())
                {
                    var named = (DBDictionary)tr.GetObject(database.NamedObjectsDictionaryId, OpenMode.ForRead);
                    return named.Contains("ACAD_GEOGRAPHICDATA") ? ((GeoLocationData)tr.GetObject(named.GetAt("ACAD_GEOGRAPHICDATA"), OpenMode.ForRead)).CoordinateSystem : "";
                }
            }
        }
    }
}
