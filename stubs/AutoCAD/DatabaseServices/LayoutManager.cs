// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.LayoutManager (see stubs/AutoCAD): the layouts of the working
// database. The current layout is the CTAB variable ("Model" for model space); a clone copies the template's paper-space
// entities into a new paper-space block.
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class LayoutManager
    {
        private LayoutManager() { }

        public static LayoutManager Current { get; } = new LayoutManager();

        private static Database Db => HostApplicationServices.WorkingDatabase;

        private static DBDictionary Layouts => (DBDictionary)Db.LayoutDictionaryId.Target;

        public int LayoutCount => Layouts.Count;

        public string CurrentLayout
        {
            get => Db.Variables.TryGetValue("CTAB", out object name) ? (string)name : "Model";
            set
            {
                if (value != "Model" && !Layouts.Contains(value)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "no layout " + value);
                Db.Variables["CTAB"] = value;
            }
        }

        public ObjectId GetLayoutId(string name) => Layouts.Contains(name) ? Layouts.GetAt(name) : ObjectId.Null;

        public void CloneLayout(string copyName, string newName, int newTabOrder)
        {
            DBDictionary layouts = Layouts;
            if (!layouts.Contains(copyName)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "no layout " + copyName);
            if (layouts.Contains(newName)) throw new Runtime.Exception(ErrorStatus.DuplicateRecordName, newName);
            var template = (Layout)layouts.GetAt(copyName).Target;
            var blocks = (BlockTable)Db.BlockTableId.Target;
            int n = 0;
            while (blocks.Has(BlockTableRecord.PaperSpace + n)) n++;
            var space = new BlockTableRecord { Name = BlockTableRecord.PaperSpace + n };
            blocks.Add(space);
            foreach (ObjectId id in (BlockTableRecord)template.BlockTableRecordId.Target)
                space.AppendEntity((Entity)((Entity)id.Target).Clone());
            layouts.SetAt(newName, new Layout { LayoutName = newName, TabOrder = newTabOrder, BlockTableRecordId = space.ObjectId });
        }

        public void DeleteLayout(string name)
        {
            var layout = (Layout)GetLayoutId(name).Target ?? throw new Runtime.Exception(ErrorStatus.InvalidInput, "no layout " + name);
            var space = (BlockTableRecord)layout.BlockTableRecordId.Target;
            foreach (ObjectId id in space.Cast<ObjectId>().ToList()) id.Target.Erase();
            if (space.Name != BlockTableRecord.PaperSpace) space.Erase();
            layout.Erase();
            if (string.Equals(CurrentLayout, name, System.StringComparison.OrdinalIgnoreCase)) Db.Variables["CTAB"] = "Model";
        }
    }
}
