// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.NoteLabel (see stubs/Civil3D): a general note label. Its text is
// one line a text component of its style, the component's override when there is one, else the component's name. Drawings
// hold it as <NoteLabel location="x,y,z" style="handle" L1="text" .../>.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.Civil.DatabaseServices.Styles;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class NoteLabel : Label
    {
        private readonly Dictionary<string, string> overrides = new Dictionary<string, string>();

        /// <summary>Adds a note label with that style to the model space of the working drawing; its id.</summary>
        public static ObjectId Create(Point3d location, ObjectId styleId, ObjectId markerStyleId)
        {
            Database db = HostApplicationServices.WorkingDatabase;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite);
                var label = new NoteLabel { LabelLocation = location, StyleId = styleId };
                ObjectId id = space.AppendEntity(label);
                tr.AddNewlyCreatedDBObject(label, true);
                tr.Commit();
                return id;
            }
        }

        public ObjectIdCollection GetTextComponentIds()
        {
            if (StyleId.IsNull) return new ObjectIdCollection();
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
                return ((LabelStyle)tr.GetObject(StyleId, OpenMode.ForRead)).GetComponents(LabelStyleComponentType.Text);
        }

        public void SetTextComponentOverride(ObjectId componentId, string text) => overrides[ComponentName(componentId)] = text;

        public string GetTextComponentOverride(ObjectId componentId) =>
            overrides.TryGetValue(ComponentName(componentId), out string text) ? text : "";

        /// <summary>The label's lines, in the order of the style's components.</summary>
        private List<string> Lines() =>
            GetTextComponentIds().Cast<ObjectId>().Select(ComponentName).Select(n => overrides.TryGetValue(n, out string t) ? t : n).ToList();

        private string ComponentName(ObjectId componentId)
        {
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
                return ((LabelStyleTextComponent)tr.GetObject(componentId, OpenMode.ForRead)).Name;
        }

        protected override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (string line in Lines()) wd.Geometry.Record("text \"" + line + "\" at " + LabelLocation);
            return true;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            foreach (KeyValuePair<string, string> text in overrides) filer.Write(text.Key, text.Value);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            overrides.Clear();
            foreach (var attribute in filer.Element.Attributes().Where(a => a.Name.LocalName.StartsWith("L") && a.Name.LocalName.Skip(1).All(char.IsDigit)))
                overrides[attribute.Name.LocalName] = attribute.Value;
        }
    }
}
