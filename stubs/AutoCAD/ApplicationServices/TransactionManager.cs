// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.TransactionManager (see stubs/AutoCAD): the transaction
// manager of a drawing (Database.TransactionManager is one), as the parts name it; the work is its base's.
namespace Autodesk.AutoCAD.ApplicationServices
{
    public class TransactionManager : DatabaseServices.TransactionManager
    {
        internal TransactionManager(DatabaseServices.Database database) : base(database)
        {
        }
    }
}
