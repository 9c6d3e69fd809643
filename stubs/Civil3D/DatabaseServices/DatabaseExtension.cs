// Stand-in for Civil 3D's extension of AutoCAD's Database with its alignments (see stubs/Civil3D).
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;

namespace Autodesk.Civil.DatabaseServices
{
    public static class DatabaseExtension
    {
        public static ObjectIdCollection GetCivilAlignmentIds(this Database database) => CivilApplication.GetCivilDocument(database).GetAlignmentIds();
    }
}
