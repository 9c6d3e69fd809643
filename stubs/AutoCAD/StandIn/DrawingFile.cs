// The stand-in's own drawing format: plain XML. The root <Drawing> holds <header> (variables as attributes), the symbol
// tables and the named-objects dictionary. Each object is an element named after its class (ObjectTypes) with an optional
// handle (hex) and key (dictionary entries); its fields are attributes and lower-case child elements (WriteTo), the objects
// it owns are child elements named with a capital, an extension dictionary is a child <DBDictionary extension="true">.
// Tables and records that a file leaves out are added with their defaults, so a hand-written drawing can be short.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace StandIn
{
    public static class DrawingFile
    {
        public static void Write(Database db, string path) => ToXml(db).Save(path);

        public static XDocument ToXml(Database db)
        {
            var header = new XElement("header", db.Variables.Select(v =>
                new XAttribute(v.Key, v.Value is IFormattable f ? f.ToString(null, CultureInfo.InvariantCulture) : v.Value)));
            var root = new XElement("Drawing", header);
            foreach (ObjectId id in new[] { db.LinetypeTableId, db.LayerTableId, db.TextStyleTableId, db.RegAppTableId, db.ViewTableId, db.BlockTableId, db.NamedObjectsDictionaryId })
                root.Add(ToXml(id.Target, null));
            return new XDocument(root);
        }

        /// <summary>One object with what it owns.</summary>
        public static XElement ToXml(DBObject obj, string key)
        {
            var element = new XElement(ObjectTypes.ElementName(obj.GetType()), new XAttribute("handle", obj.Handle.ToString()));
            if (key != null) element.Add(new XAttribute("key", key));
            obj.WriteTo(new DrawingFiler(element));
            if (!obj.ExtensionDictionary.IsNull && !obj.ExtensionDictionary.IsErased)
            {
                XElement dictionary = ToXml(obj.ExtensionDictionary.Target, null);
                dictionary.Add(new XAttribute("extension", "true"));
                element.Add(dictionary);
            }
            foreach (KeyValuePair<string, DBObject> owned in obj.Owned()) element.Add(ToXml(owned.Value, owned.Key));
            return element;
        }

        public static void Read(Database db, string path) => Read(db, XDocument.Load(path));

        public static void Read(Database db, XDocument document)
        {
            XElement root = document.Root;
            foreach (XAttribute handle in root.Descendants().Attributes("handle")) db.ReserveHandle(Convert.ToInt64(handle.Value, 16));
            var created = new List<KeyValuePair<DBObject, XElement>>();
            foreach (XElement element in root.Elements().Where(IsObject))
            {
                DBObject obj = Create(db, element, null, created);
                if (obj is BlockTable) db.BlockTableId = obj.ObjectId;
                else if (obj is LayerTable) db.LayerTableId = obj.ObjectId;
                else if (obj is LinetypeTable) db.LinetypeTableId = obj.ObjectId;
                else if (obj is TextStyleTable) db.TextStyleTableId = obj.ObjectId;
                else if (obj is RegAppTable) db.RegAppTableId = obj.ObjectId;
                else if (obj is ViewTable) db.ViewTableId = obj.ObjectId;
                else if (obj is DBDictionary) db.NamedObjectsDictionaryId = obj.ObjectId;
            }
            // records first: entities name their layers, styles and blocks
            foreach (KeyValuePair<DBObject, XElement> entry in created.OrderBy(e => e.Key is SymbolTableRecord ? 0 : 1))
                entry.Key.ReadFrom(new DrawingFiler(entry.Value));
            db.AddDefaults();
            foreach (XAttribute variable in root.Elements("header").Attributes())
            {
                db.Variables.TryGetValue(variable.Name.LocalName, out object old);
                db.Variables[variable.Name.LocalName] =
                    old is short ? short.Parse(variable.Value, CultureInfo.InvariantCulture) :
                    old is double ? double.Parse(variable.Value, CultureInfo.InvariantCulture) : (object)variable.Value;
            }
        }

        private static bool IsObject(XElement e) => char.IsUpper(e.Name.LocalName[0]);

        private static DBObject Create(Database db, XElement element, DBObject owner, List<KeyValuePair<DBObject, XElement>> created)
        {
            var obj = (DBObject)Activator.CreateInstance(ObjectTypes.Find(element.Name.LocalName), true);
            string handle = (string)element.Attribute("handle");
            db.AddObject(obj, owner, handle == null ? 0 : Convert.ToInt64(handle, 16));
            if (owner != null)
            {
                if ((string)element.Attribute("extension") == "true") owner.ExtensionDictionary = obj.ObjectId;
                else owner.Own((string)element.Attribute("key"), obj);
            }
            created.Add(new KeyValuePair<DBObject, XElement>(obj, element));
            foreach (XElement child in element.Elements().Where(IsObject)) Create(db, child, obj, created);
            return obj;
        }
    }
}
