using Autodesk.AutoCAD.DatabaseServices;

namespace Common
{
    /// <summary>
    /// Holds return of selection message and object.
    /// </summary>
    public class SelectedEntity
    {
        /// <summary>
        /// Text that describes the selection.
        /// </summary>
        public string Message { get; set; }

        public DBObject SelectedObject { get; set; }

        /// <summary>
        /// Not read anywhere in these files.
        /// </summary>
        public bool Remove { get; set; }
    }
}
