/*
 * Reads and writes a project id XML file, converting between the format on disk and the 4.0 layout
 * that ProjectIdXMLData models. DeserializeProjectIdXMLFile checks the version attribute with
 * IsProjectId40XMLFormat, runs the upward mapping into a temporary file when needed, and
 * deserializes the result. SerializeProjectIdXMLFile works the other way: it serializes to a
 * temporary file and maps that file to the target path. Both methods pick the temporary path by
 * the same rule and delete it at the end. GetFinancialProjectId reads the financial id straight
 * from a project's _meta_info folder without the serializer, and the static handlers log
 * unexpected XML content to the console.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;                         // Required to Use the XmlSerializer Class.

namespace WeldaNia
{
    /*
     * Class for project id XML utilities.
     */
    public class ProjectIdXMLUtilities : IDisposable
    {
        /// <summary>
        /// Kernel32 CloseHandle, called from Dispose(bool) to release handle when it is non-zero.
        /// </summary>
        [DllImport("Kernel32")]
        private extern static Boolean CloseHandle(IntPtr handle);

        private IntPtr handle;
        private Boolean disposed = false;

        /// <summary>
        /// Returns the deserialized data, and the file at projectIdXmlFilePath itself is only read,
        /// never rewritten.
        /// </summary>
        public ProjectIdXMLData DeserializeProjectIdXMLFile(string projectIdXmlFilePath)
        {
            // Keeps everything up to and including the last backslash, so
            // C:\proj\_meta_info\projectId.xml gives C:\proj\_meta_info\. With no backslash,
            // LastIndexOf returns -1, dir is empty and the temporary file is resolved against the
            // current directory.
            string dir = projectIdXmlFilePath.Remove(projectIdXmlFilePath.LastIndexOf("\\") + 1);
            string tempXMLFile = "ProjectId40";
            string fileExt = "xml";
            // Uses the fixed name ProjectId40.xml in that directory (ProjectId40_temp.xml when the
            // source itself has that name), so concurrent calls on the same directory share one file.
            string tempXmlFilePath = dir + tempXMLFile + "." + fileExt;
            // Full paths are compared case-insensitively so that a source file already named
            // ProjectId40.xml, in any casing, is not overwritten by its own conversion output.
            if (string.Equals(Path.GetFullPath(tempXmlFilePath), Path.GetFullPath(projectIdXmlFilePath), StringComparison.OrdinalIgnoreCase))
            {
                tempXmlFilePath = dir + tempXMLFile + "_temp." + fileExt;
            }

            // Convert an older project id XML format to the 4.0 format
            if (!IsProjectId40XMLFormat(projectIdXmlFilePath))
            {
                ProjectIdXMLTranslator.MappingMapToProjectID40 mappingMapToProjectID40 = new ProjectIdXMLTranslator.MappingMapToProjectID40();
                Altova.IO.Input inputXmlFile = Altova.IO.StreamInput.createInput(projectIdXmlFilePath);
                Altova.IO.Output outputXmlFile = new Altova.IO.FileOutput(tempXmlFilePath);
                mappingMapToProjectID40.Run(inputXmlFile, outputXmlFile);
                // From here on the serializer reads the converted copy, not the caller's file.
                projectIdXmlFilePath = tempXmlFilePath;
            }

            XmlSerializer serializer = new XmlSerializer(typeof(ProjectIdXMLData));
            // The serializer skips content that ProjectIdXMLData has no member for, and these
            // handlers only write a console line for it, so deserialization still succeeds.
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            ProjectIdXMLData projectIdXmlData = null;
                        
            using (FileStream fileStream = new FileStream(projectIdXmlFilePath, FileMode.Open, FileAccess.Read))
            {
                projectIdXmlData = (ProjectIdXMLData)serializer.Deserialize(fileStream);
            }
                        
            // This runs whether or not a conversion happened, so a file already present at the
            // temporary path is removed as well.
            if (System.IO.File.Exists(tempXmlFilePath))
            {
                System.IO.File.Delete(tempXmlFilePath);
            }

            return projectIdXmlData;
        }

        /// <summary>
        /// Overwrites projectIdXmlFilePath, but the bytes on disk are what MappingMapToProjectID321
        /// produces from the serializer's XML, not the serializer output itself.
        /// </summary>
        public void SerializeProjectIdXMLFile(ProjectIdXMLData projectIdXMLData, string projectIdXmlFilePath)
        {
            string dir = projectIdXmlFilePath.Remove(projectIdXmlFilePath.LastIndexOf("\\") + 1);
            string tempXMLFile = "ProjectId40";
            string fileExt = "xml";
            string tempXmlFilePath = dir + tempXMLFile + "." + fileExt;
            if (string.Equals(Path.GetFullPath(tempXmlFilePath), Path.GetFullPath(projectIdXmlFilePath), StringComparison.OrdinalIgnoreCase))
            {
                tempXmlFilePath = dir + tempXMLFile + "_temp." + fileExt;
            }

            // Create an XmlSerializer for the type.
            XmlSerializer serializer = new XmlSerializer(typeof(ProjectIdXMLData));
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            // The using block closes the temporary file before the mapping opens it for input.
            using (System.IO.TextWriter writer = new System.IO.StreamWriter(tempXmlFilePath))
            {
                // Serialize this instance of the Class to a StreamWriter.
                serializer.Serialize(writer, projectIdXMLData);
            }

            ProjectIdXMLTranslator.MappingMapToProjectID321 mappingMapToProjectID321 = new ProjectIdXMLTranslator.MappingMapToProjectID321();
            Altova.IO.Input inputXmlFile = Altova.IO.StreamInput.createInput(tempXmlFilePath);
            Altova.IO.Output outputXmlFile = new Altova.IO.FileOutput(projectIdXmlFilePath);
            // Reads the temporary 4.0 file and writes the mapped result to the caller's path.
            mappingMapToProjectID321.Run(inputXmlFile, outputXmlFile);

            if (System.IO.File.Exists(tempXmlFilePath))
            {
                System.IO.File.Delete(tempXmlFilePath);
            }
        }

        /// <summary>
        /// Returns "" when the file has no Financial element; with several, each loop pass
        /// overwrites feid, so the last one wins.
        /// </summary>
        public static string GetFinancialProjectId(string projectPath)
        {
            // Guarantees exactly one separator before _meta_info, whether or not the caller ends
            // the path with a backslash.
            if (!projectPath.EndsWith("\\"))
            {
                projectPath += "\\";
            }
            XDocument xmlDoc = XDocument.Load(projectPath + @"_meta_info\projectId.xml");

            var financial_projects = (from financial in xmlDoc.Descendants("Financial")
                         select new 
                         {
                             item = financial.Element("Item").Value,
                             segment = financial.Element("Segment").Value,
                             phaseGroup = financial.Element("PhaseGroup").Value,
                             phaseType = financial.Element("PhaseType").Value,
                             sequence = financial.Element("Sequence").Value
                         });

            string feid = "";
            foreach (var item in financial_projects)
            {
                // PhaseGroup and PhaseType are joined with no dash, so Item 123456, Segment 1,
                // PhaseGroup 5, PhaseType 2 and Sequence 01 give 123456-1-52-01.
                feid = item.item + "-" + item.segment + "-" + item.phaseGroup + item.phaseType + "-" + item.sequence;
            }
            return feid;
        }

        /// <summary>
        /// Returns true only when the first PELTELINProjectID element has an XMLVersion attribute
        /// that equals the 4.0 version string exactly, case included. The reader stops at that
        /// element.
        /// </summary>
        static bool IsProjectId40XMLFormat(string projectIdXmlFilePath)
        {
            bool isProjectId40XMLFormat = false;

            using (XmlReader reader = XmlReader.Create(projectIdXmlFilePath))
            {
                // If no such element exists, the reader ends at the end of the file and
                // GetAttribute returns null, so the result is false and the file is treated as the
                // older format.
                reader.ReadToFollowing("PELTELINProjectID");
                string projectIDXmlFormatVersion = reader.GetAttribute("XMLVersion");
                if (!string.IsNullOrEmpty(projectIDXmlFormatVersion) && projectIDXmlFormatVersion == "FDOTXML4.0")
                {
                    isProjectId40XMLFormat = true;
                }
            }

            return isProjectId40XMLFormat;
        }

        /// <summary>
        /// Each of the four handlers prints the unexpected name with its line and column, and none
        /// of them throw, so reading goes on.
        /// </summary>
        static void serializer_UnknownAttribute(object sender, XmlAttributeEventArgs e)
        {
            Console.WriteLine("Unknown Attribute \"" + e.Attr.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
        }

        static void serializer_UnknownElement(object sender, XmlElementEventArgs e)
        {
            Console.WriteLine("Unknown Element \"" + e.Element.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
        }

        static void serializer_UnknownNode(object sender, XmlNodeEventArgs e)
        {
            Console.WriteLine("Unknown Node \"" + e.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
        }

        static void serializer_UnreferencedObject(object sender, UnreferencedObjectEventArgs e)
        {
            Console.WriteLine("Unreferenced Object: ID = \"" + e.UnreferencedId + "\" Unreferenced Object = \"" + e.UnreferencedObject + "\".");
        }

        /// <summary>
        /// SuppressFinalize keeps the finalizer from running Dispose(false) again after an explicit
        /// call.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(Boolean disposing)
        {
            // The disposed flag turns repeated calls into no-ops, and handle is zeroed so
            // CloseHandle is never called twice on the same value.
            if (!this.disposed)
            {
                if (handle != IntPtr.Zero) CloseHandle(handle);
                handle = IntPtr.Zero;
            }

            disposed = true;
        }

        /// <summary>
        /// Runs only if Dispose was not called, and goes through the same guarded cleanup.
        /// </summary>
        ~ProjectIdXMLUtilities()
        {
            Dispose(false);
        }

        
    }
}
