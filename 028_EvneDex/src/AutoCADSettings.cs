using System;
using System.Globalization;
using System.Xml;
using ACSMCOMPONENTS25Lib;

namespace EvneDex
{
    /// <summary>
    /// The settings file (Peltelin.TRNSport.xml): the drawing properties of the text and lines,
    /// the template layout, the table layout and the counties that may be chosen; plus the sheet
    /// set and subset chosen in the form.
    /// </summary>
    internal class AutoCADSettings : TableSettings
    {
        public string text_color = "";
        public string line_color = "";
        public string text_style = "";
        public string text_layer = "";
        public string line_layer = "";
        public string line_type = "";
        public string line_weight = "";
        public string template_name = "";
        public SSMWrapper ssm_wrapper = null;
        public AcSmSubset SelectedSubset = null;
        public string[] CountyList = new string[0];

        public AutoCADSettings(string xmlPath)
        {
            XmlDocument settings = new XmlDocument();
            settings.Load(xmlPath);

            text_color = XmlUtility.GetInnerText(settings, "/TRNSport/text_color").Trim();
            line_color = XmlUtility.GetInnerText(settings, "/TRNSport/line_color").Trim();
            text_style = XmlUtility.GetInnerText(settings, "/TRNSport/text_style").Trim();
            text_layer = XmlUtility.GetInnerText(settings, "/TRNSport/text_layer").Trim();
            line_layer = XmlUtility.GetInnerText(settings, "/TRNSport/line_layer").Trim();
            line_type = XmlUtility.GetInnerText(settings, "/TRNSport/line_type").Trim();
            line_weight = XmlUtility.GetInnerText(settings, "/TRNSport/line_weight").Trim();
            template_name = XmlUtility.GetInnerText(settings, "/TRNSport/template_name").Trim();

            row_height = Number(settings, "row_height", row_height);
            horizontal_buffer = Number(settings, "horizontal_buffer", horizontal_buffer);
            vertical_buffer = Number(settings, "vertical_buffer", vertical_buffer);
            start_x = Number(settings, "start_x", start_x);
            start_y = Number(settings, "start_y", start_y);
            spacing = Number(settings, "spacing", spacing);
            table_height = Number(settings, "table_height", table_height);

            int col = 0;
            foreach (XmlElement column in settings.SelectNodes("/TRNSport/Table/Column"))
            {
                Cell header = new Cell(column.GetAttribute("Title"), true, double.Parse(column.GetAttribute("Width"), CultureInfo.InvariantCulture), row_height);
                Column tableColumn = new Column(column.GetAttribute("Name"), 2, col++, true, header);
                tableColumn.Alignment = (TextAlignment)Enum.Parse(typeof(TextAlignment), column.GetAttribute("Align"));
                columns.Add(tableColumn);
                table_width += tableColumn.Width;
            }

            XmlNodeList counties = settings.SelectNodes("/TRNSport/Counties/County");
            CountyList = new string[counties.Count];
            for (int i = 0; i < counties.Count; i++) CountyList[i] = counties[i].InnerText.Trim().ToUpper();
        }

        private static double Number(XmlDocument settings, string name, double fallback)
        {
            string text = XmlUtility.GetInnerText(settings, "/TRNSport/Table/" + name).Trim();
            return text == "" ? fallback : double.Parse(text, CultureInfo.InvariantCulture);
        }
    }
}
