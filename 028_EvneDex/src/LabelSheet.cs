namespace EvneDex
{
    /// <summary>
    /// How the sheets of one run are named and numbered, and whether they join the sheet set.
    /// </summary>
    internal class LabelSheet
    {
        public string County = "";
        public string FinancialNumber = "";
        public string SheetPrefixAndNumber = "";
        public string SheetNumberPrefix = "";
        public int SheetNumber = 1;
        public string NewSheetNumber = "";
        public string SheetTitle = "";
        public bool LabelSheetChecked = false;
        public string Suffix = "";
    }
}
