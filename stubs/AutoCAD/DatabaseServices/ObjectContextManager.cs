// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContextManager (see stubs/AutoCAD): a drawing's context
// collections by name; the annotation scales ("ACDB_ANNOTATIONSCALES") start with the drawing's current scale.
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectContextManager
    {
        private readonly Database database;
        private readonly Dictionary<string, ObjectContextCollection> collections = new Dictionary<string, ObjectContextCollection>();

        internal ObjectContextManager(Database database)
        {
            this.database = database;
        }

        public ObjectContextCollection GetContextCollection(string collectionName)
        {
            if (!collections.TryGetValue(collectionName, out ObjectContextCollection collection))
            {
                collection = new ObjectContextCollection();
                if (collectionName == "ACDB_ANNOTATIONSCALES") collection.AddContext(database.Cannoscale);
                collections[collectionName] = collection;
            }
            return collection;
        }
    }
}
