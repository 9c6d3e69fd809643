// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContextManager (see stubs/AutoCAD): a drawing's context
// collections; "ACDB_ANNOTATIONSCALES" holds the current annotation scale.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectContextManager
    {
        private readonly Database database;

        internal ObjectContextManager(Database database)
        {
            this.database = database;
        }

        public ObjectContextCollection GetContextCollection(string collectionName)
        {
            var collection = new ObjectContextCollection(collectionName);
            if (collectionName == "ACDB_ANNOTATIONSCALES") collection.AddContext(database.Cannoscale);
            return collection;
        }
    }
}
