// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.PropertyDataServices (see stubs/Civil3D):
// attaches property sets to objects (in the object's extension dictionary, one entry a definition), finds and removes them.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using AecDictionary = Autodesk.Aec.DatabaseServices.Dictionary;

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public static class PropertyDataServices
    {
        /// <summary>Attaches a set of the definition (if not attached yet) holding its default values; eNotApplicable when the definition does not apply to the object's kind.</summary>
        public static void AddPropertySet(DBObject dbObject, ObjectId propertySetDefinitionId) => AecDictionary.Use(dbObject.Database, tr =>
        {
            var definition = (PropertySetDefinition)tr.GetObject(propertySetDefinitionId, OpenMode.ForRead);
            string name = Name(tr, propertySetDefinitionId);
            if (!definition.AppliesTo(dbObject.GetRXClass().DxfName))
                throw new Exception(ErrorStatus.NotApplicable, name + " does not apply to " + dbObject.GetRXClass().DxfName);
            if (dbObject.ExtensionDictionary.IsNull) dbObject.CreateExtensionDictionary();
            var sets = (DBDictionary)tr.GetObject(dbObject.ExtensionDictionary, OpenMode.ForWrite);
            if (sets.Contains(name)) return 0;
            // the new set takes the definition's default values as they are now
            var set = new PropertySet { PropertySetDefinitionName = name };
            foreach (PropertyDefinition d in definition.Definitions) set.SetAt(d.Id, d.DefaultData);
            sets.SetAt(name, set);
            return 0;
        });

        /// <summary>The set of that definition attached to the object; eKeyNotFound when none is.</summary>
        public static ObjectId GetPropertySet(DBObject dbObject, ObjectId propertySetDefinitionId) => AecDictionary.Use(dbObject.Database, tr =>
        {
            string name = Name(tr, propertySetDefinitionId);
            ObjectId id = GetPropertySets(dbObject).Cast<ObjectId>().FirstOrDefault(s => ((PropertySet)tr.GetObject(s, OpenMode.ForRead)).PropertySetDefinitionName == name);
            return id.IsNull ? throw new Exception(ErrorStatus.KeyNotFound, "no property set " + name + " on the object") : id;
        });

        public static ObjectIdCollection GetPropertySets(DBObject dbObject) => AecDictionary.Use(dbObject.Database, tr =>
        {
            if (dbObject.ExtensionDictionary.IsNull) return new ObjectIdCollection();
            var sets = (DBDictionary)tr.GetObject(dbObject.ExtensionDictionary, OpenMode.ForRead);
            return new ObjectIdCollection(sets.Cast<DBDictionaryEntry>().Where(e => tr.GetObject(e.Value, OpenMode.ForRead) is PropertySet).Select(e => e.Value).ToArray());
        });

        /// <summary>Detaches the set of that definition (nothing when none is attached).</summary>
        public static void RemovePropertySet(DBObject dbObject, ObjectId propertySetDefinitionId) => AecDictionary.Use(dbObject.Database, tr =>
        {
            string name = Name(tr, propertySetDefinitionId);
            ObjectId id = GetPropertySets(dbObject).Cast<ObjectId>().FirstOrDefault(s => ((PropertySet)tr.GetObject(s, OpenMode.ForRead)).PropertySetDefinitionName == name);
            if (id.IsNull) return 0;
            var sets = (DBDictionary)tr.GetObject(dbObject.ExtensionDictionary, OpenMode.ForWrite);
            sets.Remove(id);
            tr.GetObject(id, OpenMode.ForWrite).Erase();
            return 0;
        });

        /// <summary>The definition's name: its key in the definitions dictionary.</summary>
        private static string Name(Transaction tr, ObjectId definitionId)
        {
            var definitions = (DBDictionary)tr.GetObject(tr.GetObject(definitionId, OpenMode.ForRead).OwnerId, OpenMode.ForRead);
            return definitions.Cast<DBDictionaryEntry>().First(e => e.Value == definitionId).Key;
        }
    }
}
