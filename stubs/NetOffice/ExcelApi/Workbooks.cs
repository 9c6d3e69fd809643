// Stand-in for NetOffice's NetOffice.ExcelApi.Workbooks (see stubs/NetOffice): the workbooks this Application has open.
using System.Collections.Generic;

namespace NetOffice.ExcelApi
{
    public class Workbooks
    {
        private readonly List<Workbook> open = new List<Workbook>();

        internal Workbooks(Application application)
        {
            Application = application;
        }

        public Application Application { get; }

        public int Count => open.Count;

        /// <summary>Opens the .xls file (Excel's Open with every optional argument left out).</summary>
        public Workbook _Open(string filename)
        {
            var workbook = new Workbook(this, filename);
            open.Add(workbook);
            return workbook;
        }

        internal void Closed(Workbook workbook) => open.Remove(workbook);

        internal void CloseAll()
        {
            foreach (Workbook workbook in open.ToArray()) workbook.Close(false);
        }
    }
}
