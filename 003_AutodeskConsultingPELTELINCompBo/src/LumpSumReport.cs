namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Form 700-050-05, lump sum: station, side and quantity of each Items/LumpSum entry.
    /// </summary>
    class LumpSumReport : ReportItemBaseImpl
    {
        public override string PayItemSelectNode { get { return "Items/LumpSum"; } }
    }
}
