namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Form 700-050-04, volume measure: station, side and volume of each Items/Volume entry.
    /// </summary>
    class VolumeMeasuresReport : ReportItemBaseImpl
    {
        public override string PayItemSelectNode { get { return "Items/Volume"; } }
    }
}
