namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Form 700-050-02, curb and gutter computations: station, side and length of each Items/Length entry.
    /// </summary>
    class CurbAndGutterReport : ReportItemBaseImpl
    {
        public override string PayItemSelectNode { get { return "Items/Length"; } }
    }
}
