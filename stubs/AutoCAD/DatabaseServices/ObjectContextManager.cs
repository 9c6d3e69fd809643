// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContextManager (see stubs/AutoCAD): a drawing's context
// collections; ACDB_ANNOTATIONSCALES starts with the 1:1 scale, as a new drawing does.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectContextManager
    {
        private readonly Dictionary<string, ObjectContextCollection> collections = new Dictionary<string, ObjectContextCollection>(StringComparer.OrdinalIgnoreCase);

        internal ObjectContextManager()
        {
            var scales = new ObjectContextCollection("ACDB_ANNOTATIONSCALES");
            scales.AddContext(new AnnotationScale { Name = "1:1" });
            collections.Add(scales.Name, scales);
        }

        public ObjectContextCollection GetContextCollection(string collectionName) =>
            collections.TryGetValue(collectionName, out ObjectContextCollection found) ? found : null;
    }
}
