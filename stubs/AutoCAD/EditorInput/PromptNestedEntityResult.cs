// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptNestedEntityResult (see stubs/AutoCAD).
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptNestedEntityResult : PromptEntityResult
    {
        internal PromptNestedEntityResult(PromptStatus status, string stringResult, ObjectId id, Point3d pickedPoint)
            : base(status, stringResult, id, pickedPoint) { }
    }
}
