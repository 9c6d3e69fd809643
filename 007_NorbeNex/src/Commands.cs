using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using TordaVel;

namespace NorbeNex
{
    /// <summary>
    /// The commands that the Intellassembly tray menu sends (Global.MakeContextMenu).
    /// </summary>
    public class Commands
    {
        /// <summary>
        /// Adds a target object under a code to the Intellassembly record (projected onto every baseline alignment whose
        /// name matches the pattern), or removes a target from it.
        /// </summary>
        [CommandMethod("EditIntellassemblyTargets")]
        public void EditIntellassemblyTargets()
        {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
            PromptKeywordOptions action = new PromptKeywordOptions("\nAdd or remove a target [Add/Remove] <Add>: ");
            action.Keywords.Add("Add");
            action.Keywords.Add("Remove");
            action.Keywords.Default = "Add";
            action.AllowNone = true;
            PromptResult actionResult = ed.GetKeywords(action);
            if (actionResult.Status != PromptStatus.OK && actionResult.Status != PromptStatus.None) return;

            PromptEntityResult target = ed.GetEntity("\nSelect the target object: ");
            if (target.Status != PromptStatus.OK) return;

            if (actionResult.StringResult == "Remove")
            {
                IntellassemblyUtilities.RemoveFromBaselineRecords(target.ObjectId);
                ed.WriteMessage("\nTarget removed from the Intellassembly record.");
                return;
            }

            PromptResult code = ed.GetString(new PromptStringOptions("\nTarget code: ") { AllowSpaces = false });
            if (code.Status != PromptStatus.OK || code.StringResult.Trim().Length == 0) return;
            PromptStringOptions patternOptions = new PromptStringOptions("\nBaseline alignment names to match (regular expression) <.*>: ") { AllowSpaces = false };
            PromptResult pattern = ed.GetString(patternOptions);
            if (pattern.Status != PromptStatus.OK) return;
            string regex = pattern.StringResult.Trim().Length == 0 ? ".*" : pattern.StringResult.Trim();

            bool added = IntellassemblyUtilities.AddToBaselineRecords(target.ObjectId, code.StringResult.Trim(), null, 0.0, 0.0, 0.0, "Name", regex);
            ed.WriteMessage(added ? "\nTarget added to the Intellassembly record." : "\nThe target was not projected onto any baseline alignment.");
        }

        /// <summary>Puts the critical stations of the targets on the selected corridors' regions and rebuilds them.</summary>
        [CommandMethod("Regionate")]
        public void Regionate()
        {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
            PromptSelectionResult selection = ed.GetSelection(new PromptSelectionOptions { MessageForAdding = "\nSelect corridors: " });
            if (selection.Status != PromptStatus.OK) return;
            ObjectId[] corridors;
            using (Transaction tr = Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction())
            {
                corridors = selection.Value.GetObjectIds().Where(id => tr.GetObject(id, OpenMode.ForRead) is Autodesk.Civil.DatabaseServices.Corridor).ToArray();
                tr.Commit();
            }
            Global.TriggerRegionateAndRebuildOnCorridors(corridors);
        }

        /// <summary>Writes the drawing's Intellassembly record (its XML) on the command line.</summary>
        [CommandMethod("DumpIassyXRecToEditor")]
        public void DumpIassyXRecToEditor()
        {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
            IntellassemblyDataRecord idr = IntellassemblyUtilities.GetIntellassemblyDataRecord();
            ed.WriteMessage(idr == null ? "\nThe drawing has no Intellassembly record." : "\n" + TordaVel.Utilities.SerializeIntellassemblyDataRecord(idr));
        }
    }
}
