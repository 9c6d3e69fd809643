using System;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// The worksheet cell (row and column from 1) a report item's property is written to; with AdjustRowCount the row
    /// is the first of a list, one row a report item.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class ExcelCellValueAttribute : Attribute
    {
        public ExcelCellValueAttribute(int row, int column, bool adjustRowCount)
        {
            Row = row;
            Column = column;
            AdjustRowCount = adjustRowCount;
        }

        public int Row { get; private set; }
        public int Column { get; private set; }
        public bool AdjustRowCount { get; private set; }
    }
}
