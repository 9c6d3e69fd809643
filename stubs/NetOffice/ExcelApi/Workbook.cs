// Stand-in for NetOffice's NetOffice.ExcelApi.Workbook (see stubs/NetOffice): an .xls file held in memory by NPOI. Save and
// SaveCopyAs compute every formula first and store the results, as Excel does, so readers see the totals.
using System;
using System.IO;
using NPOI.HSSF.UserModel;

namespace NetOffice.ExcelApi
{
    public class Workbook
    {
        private readonly Workbooks owner;

        internal Workbook(Workbooks owner, string filename)
        {
            this.owner = owner;
            FullName = Path.GetFullPath(filename);
            using (FileStream stream = File.OpenRead(FullName)) Book = new HSSFWorkbook(stream);
            Sheets = new Sheets(this);
        }

        internal HSSFWorkbook Book { get; }

        public string FullName { get; }

        public string Name => Path.GetFileName(FullName);

        public Application Application => owner.Application;

        public Sheets Sheets { get; }

        public Sheets Worksheets => Sheets;

        public void Save() => Write(FullName);

        public void SaveCopyAs(object filename) => Write((string)filename);

        /// <summary>Closes the workbook; with saveChanges true it is saved first, else the changes since the last save are lost.</summary>
        public void Close(object saveChanges)
        {
            if (saveChanges is bool save && save) Save();
            owner.Closed(this);
        }

        private void Write(string filename)
        {
            HSSFFormulaEvaluator.EvaluateAllFormulaCells(Book);
            using (FileStream stream = File.Create(filename)) Book.Write(stream);
        }
    }
}
