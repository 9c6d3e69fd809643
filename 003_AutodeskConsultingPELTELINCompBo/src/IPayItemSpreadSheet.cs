/*
 * Describes one pay-item spreadsheet report: the XPath nodes it reads, the row and cell layout of
 * its first and later pages, its pay items keyed by group, and the column indexes for each group.
 * QTOReportEngine picks an implementation by template name, sets SourceFile, then reads QTOProject
 * and GroupPayItems.
 */
using System.Collections.Generic;
using System.Xml;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public interface IPayItemSpreadSheet
    {
        string PayItemSelectNode { get; }
        string GroupSelectNode { get; }
        bool SupportsDualColumns { get; }
        int PageEndingRow { get; }
        int PageStartingRow { get; }
        int FirstPageEndingRow { get; }
        int FirstPageStartingRow { get; }
        int TotalRowsPerSheet { get; }
        int TotalRows { get; }
        int FirstPageTotalRows { get; }
        IList<string> PageTotalCells { get; }
        IList<string> FirstPageTotalCells { get; }
        IList<string> ProjectGrandTotalCells { get; }
        /// <summary>
        /// Keyed by group description; the engine looks up each unit-matched group here before
        /// writing it.
        /// </summary>
        Dictionary<string, IList<string>> GroupPayItems { get; }
        string SourceFile { get; set; }
        QTOProject QTOProject { get; }
        string PayItemId { get; }
        string PayItemDescription { get; }
        IList<string>UnitOfMesaure { get; }

        IList<string> GetPayItems(XmlElement e);
        IList<int> GetColumnIndexes(PayItemGroup group);
        QTOProject ReadXmlFile();
        string FormulaUnits { get; set; }
    }
}
