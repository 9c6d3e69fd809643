// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.JigPromptPointOptions (see stubs/AutoCAD).
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public class JigPromptPointOptions : JigPromptOptions
    {
        public JigPromptPointOptions() { }

        public JigPromptPointOptions(string message) : base(message) { }

        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
    }
}
