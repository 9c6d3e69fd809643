using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using PELTELIN.CADD.Common.Xml.Data;

namespace GeotechDataManager.Example
{
    /// <summary>
    /// Example of the GeotechDataManager library: imports a geotechnical workbook with one of its
    /// importers, optionally opens the lab-tests dialog for each borehole, and writes the borehole XML.
    /// Usage: GeotechDataManager.Example.exe boreholes|navagator|spt WORKBOOK.xlsx OUT.xml [labtests]
    /// </summary>
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: GeotechDataManager.Example.exe boreholes|navagator|spt WORKBOOK.xlsx OUT.xml [labtests]");
                return 2;
            }
            var errors = new List<string>();
            BoreHolesXmlData data;
            switch (args[0])
            {
                case "boreholes":
                    data = BoreholeExcelImporter.GetBorholeData(args[1]);
                    break;
                case "navagator":
                    data = NavagatorImporter.IsValidSpreadSheet(args[1], errors) ? NavagatorImporter.GetBoreHoleData(args[1]) : null;
                    break;
                case "spt":
                    data = SPTImporter.IsValidSpreadSheet(args[1], errors) ? SPTImporter.GetBoreHoleData(args[1]) : null;
                    break;
                default:
                    Console.Error.WriteLine("unknown importer: " + args[0]);
                    return 2;
            }
            if (data == null)
            {
                errors.ForEach(Console.Error.WriteLine);
                return 1;
            }
            if (args.Length > 3 && args[3] == "labtests")
            {
                foreach (BoreHole boreHole in data.BoreHoles)
                {
                    using (var form = new LabTestsForm(boreHole.LabTests) { Text = "Lab Tests: " + boreHole.BoreholeId })
                    {
                        form.ShowDialog();
                    }
                }
            }
            using (var writer = new StreamWriter(args[2]))
            {
                new XmlSerializer(typeof(BoreHolesXmlData)).Serialize(writer, data);
            }
            Console.WriteLine(data.BoreHoles.Count + " borehole(s) written to " + args[2]);
            return 0;
        }
    }
}
