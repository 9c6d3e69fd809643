// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.SelectedObject (see stubs/AutoCAD).
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.EditorInput
{
    public class SelectedObject
    {
        internal SelectedObject(ObjectId id)
        {
            ObjectId = id;
        }

        public SelectedObject(ObjectId id, SelectionMethod method, System.IntPtr gsMarker) : this(id) { }

        public ObjectId ObjectId { get; }
    }
}
