// Stand-in for NetOffice's NetOffice.ExcelApi.Application (see stubs/NetOffice): an "Excel" whose workbooks are .xls files
// read and written by NPOI. Nothing is shown, so DisplayAlerts changes nothing.
using System;

namespace NetOffice.ExcelApi
{
    public class Application : IDisposable
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
        }

        /// <summary>The workbook library's version (no Excel runs here).</summary>
        public string Version => typeof(NPOI.HSSF.UserModel.HSSFWorkbook).Assembly.GetName().Version.ToString();

        public bool DisplayAlerts { get; set; } = true;

        public Workbooks Workbooks { get; }

        /// <summary>Closes every open workbook without saving, as Excel does with DisplayAlerts off.</summary>
        public void Quit() => Workbooks.CloseAll();

        public void Dispose() { }
    }
}
