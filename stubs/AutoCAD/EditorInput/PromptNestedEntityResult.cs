// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptNestedEntityResult (see stubs/AutoCAD): the entity inside a
// block reference and the reference's transform.
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptNestedEntityResult : PromptEntityResult
    {
        internal PromptNestedEntityResult(PromptStatus status, ObjectId id, Point3d pickedPoint, Matrix3d transform) : base(status, null, id, pickedPoint)
        {
            Transform = transform;
        }

        public Matrix3d Transform { get; }
    }
}
