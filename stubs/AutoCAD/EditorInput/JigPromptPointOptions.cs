// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.JigPromptPointOptions (see stubs/AutoCAD).
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public class JigPromptPointOptions : PromptOptions
    {
        public JigPromptPointOptions(string message) : base(message) { }

        public bool UseBasePoint { get; set; }
        public Point3d BasePoint { get; set; }
        public UserInputControls UserInputControls { get; set; }
    }
}
