namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Form 700-050-01, area computations: station, side, length, width and area of each Items/Area entry.
    /// </summary>
    class AreaComputationsReport : ReportItemBaseImpl
    {
        public override string PayItemSelectNode { get { return "Items/Area"; } }

        protected override string[] ItemFields
        {
            get { return new[] { "baselineName", "StaToSta", "side", "length", "width", "quantity" }; }
        }

        public override System.Collections.Generic.IList<int> GetColumnIndexes(PayItemGroup group)
        {
            return new System.Collections.Generic.List<int> { 2, 5, 7, 9, QuantityColumn };
        }
    }
}
