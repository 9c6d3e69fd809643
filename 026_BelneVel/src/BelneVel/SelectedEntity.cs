/*
 * Carries a selected database object with a message and a remove flag.
 */
using Autodesk.AutoCAD.DatabaseServices;

namespace BelneVel;

public class SelectedEntity
{
    public string Message { get; set; }
    public DBObject SelectedObject { get; set; }
    public bool Remove { get; set; }
}
