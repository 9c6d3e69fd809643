using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml.Serialization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using PELTELIN.CADD.Common.Xml.Data;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace FenvaVia.Dialog
{
    /// <summary>
    /// The commands that start the geotech tools. Each reads a borehole XML file (as GeotechDataManager writes it) and runs
    /// one job of GeoTechTools on the active drawing.
    /// </summary>
    public class GeotechCommands
    {
        [CommandMethod("GeotechCheckLocations")]
        public static void CheckLocations()
        {
            BoreHolesXmlData data = ReadBoreholes(out string path);
            if (data == null) return;
            foreach (string alignment in GeoTechTools.ValidateAlignments(path))
                Write("Alignment not in the drawing: " + alignment);
            Report(GeoTechTools.CheckLocationInfo(data), "Every borehole has a location.");
            GeoTechTools.CheckAlignmentInData(data);
        }

        /// <summary>Fills in the missing location forms and writes them back to the file.</summary>
        [CommandMethod("GeotechConvertLocations")]
        public static void ConvertLocations()
        {
            BoreHolesXmlData data = ReadBoreholes(out string path);
            if (data == null) return;
            Report(GeoTechTools.ConvertLocationXML(path, data), "Every borehole converted.");
            using (var writer = new StreamWriter(path))
                new XmlSerializer(typeof(BoreHolesXmlData)).Serialize(writer, data);
        }

        [CommandMethod("GeotechPlace2D")]
        public static void Place2D()
        {
            BoreHolesXmlData data = ReadBoreholes(out _);
            if (data == null) return;
            PromptDoubleResult scale = Editor().GetDouble("\nScale: ");
            if (scale.Status != PromptStatus.OK) return;
            Write(GeoTechTools.Place2DBorehole(data, scale.Value).Count + " object(s) placed.");
        }

        /// <summary>Builds the strata and water markers (on the named surface, or at the records' elevations when the
        /// answer is empty) and groups them.</summary>
        [CommandMethod("GeotechPlace3D")]
        public static void Place3D()
        {
            BoreHolesXmlData data = ReadBoreholes(out _);
            if (data == null) return;
            PromptResult surface = Editor().GetString(new PromptStringOptions("\nSurface <none>: ") { AllowSpaces = true });
            if (surface.Status != PromptStatus.OK) return;
            var errors = new List<string>();
            ObjectIdCollection ids = GeoTechTools.Place3DBorehole(data, new CheckBox { Checked = surface.StringResult != "" }, surface.StringResult, errors);
            errors.ForEach(Write);
            GeoTechTools.GroupItems(ids);
            Write(ids.Count + " object(s) placed and grouped.");
        }

        [CommandMethod("GeotechSampleLines")]
        public static void SampleLines()
        {
            BoreHolesXmlData data = ReadBoreholes(out _);
            if (data == null) return;
            PromptDoubleResult left = Editor().GetDouble("\nLeft width: ");
            if (left.Status != PromptStatus.OK) return;
            PromptDoubleResult right = Editor().GetDouble("\nRight width: ");
            if (right.Status != PromptStatus.OK) return;
            PromptResult surface = Editor().GetString(new PromptStringOptions("\nSurface: ") { AllowSpaces = true });
            if (surface.Status != PromptStatus.OK) return;
            GeoTechTools.SetSampleLineData(data, left.Value, right.Value, surface.StringResult);
        }

        private static Editor Editor() => Application.DocumentManager.MdiActiveDocument.Editor;

        private static void Write(string message) => Editor().WriteMessage("\n" + message);

        private static BoreHolesXmlData ReadBoreholes(out string path)
        {
            PromptResult file = Editor().GetString(new PromptStringOptions("\nBorehole XML file: ") { AllowSpaces = true });
            path = file.StringResult;
            if (file.Status != PromptStatus.OK) return null;
            if (!File.Exists(path))
            {
                Write("File not found: " + path);
                return null;
            }
            using (var reader = new StreamReader(path))
                return (BoreHolesXmlData)new XmlSerializer(typeof(BoreHolesXmlData)).Deserialize(reader);
        }

        private static void Report(List<List<string>> errors, string none)
        {
            if (errors == null) Write(none);
            else errors.ForEach(e => Write(string.Join(": ", e)));
        }
    }
}
