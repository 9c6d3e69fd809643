/*
 * Static helpers for pay item data: a file dialog that picks an XML file, a unit-of-measure lookup
 * in the AEC merge data held in Program.aecdb, deserialization of that merge file, and a registry
 * read of the pay item database path. PayitemDatabase.Instance uses the registry path first and
 * falls back to the dialog when that file is missing.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Windows;
using Microsoft.Win32;

using System.Linq;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;



using Autodesk.Windows;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;


#nullable disable
namespace BelneVel
{
    public class PayItemDBUtility
    {
        /// <summary>
        /// The enum values have fixed numbers, so they can be cast or compared; BrowseForXmlPath
        /// returns only Success or Canceled.
        /// </summary>
        public enum Status
        {
            Canceled = -1,
            Failed = 0,
            Success = 1
        }
        public static PayitemDatabase PID { get; set; }
        /// <summary>
        /// pid forwards to PID.Instance, so PID must be assigned before pid is read; the actual
        /// file load happens lazily inside Instance.
        /// </summary>
        public static PayitemDatabase pid { get { return PID.Instance; } }

        /// <summary>
        /// Opens browse dialog for Pay Item database xml file
        /// </summary>
        /// <param name="title"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public static Status BrowseForXmlPath(string title, out string path)
        {
            path = string.Empty;
            Microsoft.Win32.OpenFileDialog openXmlDialogBox = new Microsoft.Win32.OpenFileDialog();
            openXmlDialogBox.Filter = "Xml file (*.xml)|*.xml";
            openXmlDialogBox.Multiselect = false;
            openXmlDialogBox.Title = title;
            // ShowDialog returns a nullable bool, and only true counts as a choice; on cancel path
            // stays empty.
            if (openXmlDialogBox.ShowDialog() == true)
            {
                path = openXmlDialogBox.FileName;
                return Status.Success;
            }
            else
                return Status.Canceled;
        }

        /// <summary>
        /// Gets unit of measure from AEC database based on pay item number.
        /// </summary>
        /// <param name="payitemnumber"></param>
        /// <returns></returns>
        public static string GetUnitOfMeasureFromAECMerge(string payitemnumber)
        {
            try
            {
                // The ID comparison is exact and case-sensitive; an unknown number and any
                // exception, such as aecdb not being loaded, both give EA.
                var pitem = Program.aecdb.payItems.FirstOrDefault(pitem => pitem.payItemID.ID == payitemnumber);
                if (pitem == null)
                    return "EA";
                else
                    return pitem.unitOfMeasure.units;
            }
            catch (System.Exception)
            {
                return "EA"; // Default value in case of error
            }
        }

        public static Common.AECObjects.AECMergeDatabase InitializeAECMergeDatabase()
        {
            // Errors opening or deserializing the file are not caught here and reach the caller.
            using (TextReader aecmergereader = new StreamReader(Program.GetAECMergePathAndFileName))
            {
                var serializer = new XmlSerializer(typeof(Common.AECObjects.AECMergeDatabase));
                return (Common.AECObjects.AECMergeDatabase)serializer.Deserialize(aecmergereader);
            }
        }

        /// <summary>
        /// Returns the path of the PIDR AppSettings.Custom, or empty if path does not exist.
        /// </summary>
        /// <returns></returns>
        public static string GetPIDDatabaseLocation()
        {
            RegistryKey registry = Registry.CurrentUser.OpenSubKey(Program.PIDHiveKeyPath, false);
            // A missing key gives null through the null-conditional, and a value that is not a
            // string becomes null through as, so both cases return an empty string.
            string value = registry?.GetValue("Custom") as string;

            if (string.IsNullOrWhiteSpace(value))
                return string.Empty;

            return value;
        }
    }
}
