// Stand-in for NetOffice's NetOffice.ExcelApi.Enums (see stubs/NetOffice): the parts import the namespace; the stand-in
// writes one format, the Excel 97-2003 workbook (.xls).
namespace NetOffice.ExcelApi.Enums
{
    public enum XlFileFormat
    {
        xlExcel8 = 56
    }
}
