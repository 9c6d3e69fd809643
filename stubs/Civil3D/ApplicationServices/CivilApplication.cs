// Stand-in for Civil 3D's Autodesk.Civil.ApplicationServices.CivilApplication (see stubs/Civil3D). It holds the namespace
// that 002 imports; members come with the parts that call them.
namespace Autodesk.Civil.ApplicationServices
{
    public static class CivilApplication
    {
        /// <summary>The Civil 3D view of the active drawing.</summary>
        public static CivilDocument ActiveDocument =>
            new CivilDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database);
    }
}
