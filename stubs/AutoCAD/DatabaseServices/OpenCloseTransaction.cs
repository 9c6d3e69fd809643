// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.OpenCloseTransaction (see stubs/AutoCAD): behaves as a Transaction.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class OpenCloseTransaction : Transaction
    {
        internal OpenCloseTransaction(TransactionManager manager) : base(manager) { }
    }
}
