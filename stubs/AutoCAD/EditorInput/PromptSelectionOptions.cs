// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptSelectionOptions (see stubs/AutoCAD). The stand-in's picks are
// always in the current space, it has no paper space viewports and no window selection, so the Reject...Space,
// ...PaperspaceViewport and SinglePickInSpace options change nothing; entities on locked layers are rejected when asked.
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptSelectionOptions
    {
        public string MessageForAdding { get; set; } = "Select objects:";
        public string MessageForRemoval { get; set; } = "Remove objects:";
        public bool SingleOnly { get; set; }
        public bool AllowDuplicates { get; set; }
        public bool RejectObjectsFromNonCurrentSpace { get; set; }
        public bool RejectObjectsOnLockedLayers { get; set; }
        public bool RejectPaperspaceViewport { get; set; }
        public bool SinglePickInSpace { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
    }
}
