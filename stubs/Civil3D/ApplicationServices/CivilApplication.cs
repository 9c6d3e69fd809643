// Stand-in for Civil 3D's Autodesk.Civil.ApplicationServices.CivilApplication (see stubs/Civil3D). It holds the namespace
// that 002 imports; members come with the parts that call them.
using System.Runtime.CompilerServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    public static class CivilApplication
    {
        private static readonly ConditionalWeakTable<Database, CivilDocument> documents = new ConditionalWeakTable<Database, CivilDocument>();

        /// <summary>The Civil 3D document of the working drawing.</summary>
        public static CivilDocument ActiveDocument => GetCivilDocument(HostApplicationServices.WorkingDatabase);

        public static CivilDocument GetCivilDocument(Database database) => documents.GetValue(database, d => new CivilDocument(d));
    }
}
