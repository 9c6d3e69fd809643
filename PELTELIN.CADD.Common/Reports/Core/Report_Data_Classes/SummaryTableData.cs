namespace PELTELIN.CADD.Reports.Core.Report_Data_Classes
{
    /// <summary>
    /// One row of a quantity summary table: a pay item on one drawing object, with its quantity, where it lies along
    /// its alignment and its ad-hoc values. Every text starts as "".
    /// </summary>
    public class SummaryTableData
    {
        public string PayItemNumber { get; set; } = "";
        public string PayItemDescription { get; set; } = "";
        public string UnitOfMeasure { get; set; } = "";
        public double QuantityP { get; set; }
        public string Duration { get; set; } = "";
        public string Frequency { get; set; } = "";
        public string Length { get; set; } = "";
        public string LengthRestriction { get; set; } = "";
        public string BarrierWidth { get; set; } = "";
        public string Thickness { get; set; } = "";
        public string Cycles { get; set; } = "";
        public string ConstructionPhase { get; set; } = "";
        public string AlignmentName { get; set; } = "";
        public string BeginStation { get; set; } = "";
        public string EndStation { get; set; } = "";
        public string Offset { get; set; } = "";
        public string Side { get; set; } = "";
        public string ObjectId { get; set; } = "";
        public string ObjectHandle { get; set; } = "";
        public string DesignNotes { get; set; } = "";
        public string Function { get; set; } = "";
        public string Label { get; set; } = "";
        public string ConstructionRemarks { get; set; } = "";
        public string LocationDescription { get; set; } = "";
        public double SortValue { get; set; }
    }
}
