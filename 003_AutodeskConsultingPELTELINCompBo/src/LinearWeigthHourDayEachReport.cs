namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Form 700-050-03, linear, weight, hour, day or each: every group, with station, side and quantity of each of its
    /// pay items whatever their kind.
    /// </summary>
    class LinearWeigthHourDayEachReport : ReportItemBaseImpl
    {
        public override string PayItemSelectNode { get { return "Items/*"; } }
    }
}
