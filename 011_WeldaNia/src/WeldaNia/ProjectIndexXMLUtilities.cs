/*
 * Reads and writes a project index XML file as a ProjectIndexXMLData object with XmlSerializer,
 * with no format conversion. Both methods attach the same four console handlers, so content the
 * type does not model is logged and skipped instead of failing the read. Dispose and the finalizer
 * share one guarded cleanup path for the native handle.
 */
using System;
using System.Xml.Serialization;                         // Required to Use the XmlSerializer Class.
using System.IO;
using System.Runtime.InteropServices;

namespace WeldaNia
{
    /*
     * Class for project index XML format utilities.
     */
    public class ProjectIndexXMLUtilities : IDisposable
    {
        [DllImport("Kernel32")]
        private extern static Boolean CloseHandle(IntPtr handle);

        private IntPtr handle;
        private Boolean disposed = false;

        /// <summary>
        /// Opens the file read-only with FileStream's default sharing, which lets other processes
        /// read it at the same time but not write to it. A missing file throws
        /// FileNotFoundException.
        /// </summary>
        public ProjectIndexXMLData DeserializeProjectIndexXMLFile(string projectIndexXmlFilePath)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(ProjectIndexXMLData));
            // Unknown content does not stop Deserialize; it is reported by the handlers below.
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            ProjectIndexXMLData projectIndexXmlData = null;

            using (FileStream fileStream = new FileStream(projectIndexXmlFilePath, FileMode.Open, FileAccess.Read))
            {
                projectIndexXmlData = (ProjectIndexXMLData)serializer.Deserialize(fileStream);
            }

            return projectIndexXmlData;
        }

        /// <summary>
        /// StreamWriter creates the file or truncates an existing one, so the previous contents are
        /// replaced, not merged.
        /// </summary>
        public void SerializeProjectIndexXMLFile(ProjectIndexXMLData projectIndexXMLData, string projectIndexXmlFilePath)
        {
            // Create an XmlSerializer for the type.
            XmlSerializer serializer = new XmlSerializer(typeof(ProjectIndexXMLData));
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            System.IO.TextWriter writer = null;
            // Disposing the writer flushes and closes the file even when Serialize throws.
            using (writer = new System.IO.StreamWriter(projectIndexXmlFilePath))
            {
                // Serialize this instance of the Class to a StreamWriter.
                serializer.Serialize(writer, projectIndexXMLData);
            }
        }

        /// <summary>
        /// Each handler prints the unexpected name with its line and column, and none of them
        /// throw.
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

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(Boolean disposing)
        {
            // The disposed flag turns repeated calls into no-ops, and handle is zeroed after
            // closing.
            if (!this.disposed)
            {
                if (handle != IntPtr.Zero) CloseHandle(handle);
                handle = IntPtr.Zero;
            }

            disposed = true;
        }

        ~ProjectIndexXMLUtilities()
        {
            Dispose(false);
        }
    }
}
