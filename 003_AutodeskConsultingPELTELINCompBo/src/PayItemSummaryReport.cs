using System.Collections.Generic;
using System.Xml;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Form 700-050-10, pay item summary: one row a pay item group (unit, pay item id, description, estimated
    /// quantity), rows 6-30 on every sheet; the groups' own pay items are not read.
    /// </summary>
    class PayItemSummaryReport : ReportItemBaseImpl
    {
        public override int PageStartingRow { get { return 6; } }
        public override int PageEndingRow { get { return 30; } }
        public override int FirstPageStartingRow { get { return 6; } }
        public override int FirstPageEndingRow { get { return 30; } }
        public override int TotalRows { get { return TotalRowsPerSheet; } }
        public override IList<string> PageTotalCells { get { return new List<string>(); } }
        public override IList<string> FirstPageTotalCells { get { return new List<string>(); } }
        public override IList<string> ProjectGrandTotalCells { get { return new List<string>(); } }
        public override IList<string> UnitOfMesaure { get { return new List<string>(); } }

        /// <summary>
        /// Unit, pay item id, description and estimated quantity, in the order WriteGroupValues joins them.
        /// </summary>
        public override IList<int> GetColumnIndexes(PayItemGroup group)
        {
            return new List<int> { 8, 2, 4, 10 };
        }

        public override IList<string> GetPayItems(XmlElement e)
        {
            return new List<string>();
        }
    }
}
