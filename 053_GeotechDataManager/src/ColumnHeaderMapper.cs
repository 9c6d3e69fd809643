/*
 * Reads a worksheet's header row into records that hold each header's text, column letter and
 * column number, and looks up a column's number by its exact header text.
 */
using ClosedXML.Excel;
using System.Collections.Generic;

namespace GeotechDataManager
{
    public static class ColumnHeaderMapper
    {
        public static List<ColumnHeaderData> LoadColumnHeaderData(IXLWorksheet worksheet)
        {
            // Column numbers are 1-based, so the scan starts at A1 and the stored Number can be
            // passed straight back to worksheet.Cell or worksheet.Column.
            int i = 1;
            List<ColumnHeaderData> hm = new List<ColumnHeaderData>();
            // Scanning stops at the first blank or whitespace-only header cell, so a gap in row 1
            // hides every header to its right, and a sheet with an empty A1 gives an empty list.
            while (!string.IsNullOrWhiteSpace(worksheet.Cell(1, i).GetString()))
            {
                string name = worksheet.Cell(1, i).GetString();
                int num = i;
                string letter = worksheet.Column(i).ColumnLetter();
                ColumnHeaderData chd = new ColumnHeaderData(name, letter, num);
                hm.Add(chd);
                i++;
            }
            return hm;
        }
        public static int GetColumnNumber(string columnName, List<ColumnHeaderData> columnHeaderList)
        {
            // Returns -1 when no header matches. The comparison is exact and case-sensitive, and
            // with duplicate names the leftmost column wins.
            int num = -1;
            foreach (ColumnHeaderData chd in columnHeaderList)
            {
                if (chd.Name == columnName)
                {
                    num = chd.Number;
                    break;
                }
            }
            return num;
        }
    }
    public class ColumnHeaderData
    {
        public string Name { get; set; } = "";
        public string Letter { get; set; } = "";
        public int Number { get; set; } = -1;
        public ColumnHeaderData(string name, string letter, int number)
        {
            Name = name;
            Letter = letter;
            Number = number;
        }
    }
}
