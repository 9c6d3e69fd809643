// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyle (see stubs/Civil3D): a label style, its
// properties and its components (kept in its extension dictionary under their names).
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyle : StyleBase
    {
        public LabelStyleProperties Properties { get; } = new LabelStyleProperties();

        /// <summary>Adds a component of that name (text components only); its id.</summary>
        public ObjectId AddComponent(string name, LabelStyleComponentType type)
        {
            Transaction tr = Database.TransactionManager.TopTransaction;
            if (ExtensionDictionary.IsNull) CreateExtensionDictionary();
            var components = (DBDictionary)tr.GetObject(ExtensionDictionary, OpenMode.ForWrite);
            var component = new LabelStyleTextComponent { Name = name };
            ObjectId id = components.SetAt(name, component);
            tr.AddNewlyCreatedDBObject(component, true);
            return id;
        }

        public ObjectIdCollection GetComponents(LabelStyleComponentType type)
        {
            var ids = new ObjectIdCollection();
            if (ExtensionDictionary.IsNull) return ids;
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
                foreach (DBDictionaryEntry entry in (DBDictionary)tr.GetObject(ExtensionDictionary, OpenMode.ForRead))
                    if (!entry.Value.IsErased) ids.Add(entry.Value);
            return ids;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("layer", Properties.Label.Layer.Value);
            filer.Write("textStyle", Properties.Label.TextStyle.Value);
            filer.Write("orientation", Properties.Behavior.OrientationReference.Value.ToString());
            filer.Write("dragged", Properties.DraggedStateComponents.DisplayType.Value.ToString());
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Properties.Label.Layer.Value = filer.ReadString("layer", "0");
            Properties.Label.TextStyle.Value = filer.ReadString("textStyle", "Standard");
            Properties.Behavior.OrientationReference.Value = filer.ReadEnum("orientation", OrientationReferenceType.Object);
            Properties.DraggedStateComponents.DisplayType.Value = filer.ReadEnum("dragged", LabelContentDisplayType.AsComposed);
        }
    }
}
