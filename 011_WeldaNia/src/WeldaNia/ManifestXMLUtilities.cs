/*
 * Reads and writes manifest XML files by mapping them to and from a ManifestXMLData object with
 * XmlSerializer. Both directions build a fresh serializer and attach the same four handlers. These
 * handlers report unexpected attributes, nodes and unreferenced objects to the console. An
 * unexpected element also throws, so reading stops at the first element the data type does not
 * map. The class also implements the dispose pattern around a native handle that it releases with
 * CloseHandle.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.Runtime.InteropServices;

namespace WeldaNia
{
    public class ManifestXMLUtilities : IDisposable
    {
        private ManifestXMLData.ProjectIdFileXmlData projectIdFileXmlData = new ManifestXMLData.ProjectIdFileXmlData();
        private ManifestXMLData.ProcessedXmlData processedXmlData = new ManifestXMLData.ProcessedXmlData();
        private ManifestXMLData.ProcessedByXmlData processedByXmlData = new ManifestXMLData.ProcessedByXmlData();
        public ManifestXMLUtilities()
        {
        }

        /// <summary>
        /// Opens the file read-only with FileMode.Open, so a missing path throws instead of
        /// creating a file. It then deserializes the whole document from the stream and closes the
        /// stream before returning the populated object.
        /// </summary>
        public ManifestXMLData DeserializeManifestXMLFile(string manifestXmlFilePath)//Reading
        {
            XmlSerializer ser = new XmlSerializer(typeof(ManifestXMLData));
            ser.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            ser.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            ser.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            ser.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);
            FileStream fs = new FileStream(manifestXmlFilePath, FileMode.Open, FileAccess.Read);
            ManifestXMLData manifestXMLData = (ManifestXMLData)ser.Deserialize(fs);
            fs.Close();
            return manifestXMLData;
        }
        public void SerializeManifestXMLData(ManifestXMLData manifestXMLData, string manifestXmlFilePath)//Writing
        {
            TextWriter writer = null;
            try
            {
                XmlSerializer ser = new XmlSerializer(typeof(ManifestXMLData));
                ser.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
                ser.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
                ser.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
                ser.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);
                
                // StreamWriter on a path creates the file or overwrites an existing one and writes
                // UTF-8 text. The catch below closes it so the file is released before the
                // exception propagates.
                writer = new StreamWriter(manifestXmlFilePath);
                ser.Serialize(writer, manifestXMLData);
                writer.Close();
            }
            catch (Exception ex)
            {
                // The writer is still null when the failure happened before or during its
                // construction, so the close is guarded.
                if (writer != null)
                {
                    writer.Close();
                }
                throw ex;
            }
        }

        private void serializer_UnknownAttribute(object sender, XmlAttributeEventArgs e)
        {
            Console.WriteLine("Unknown Attribute \"" + e.Attr.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
        }
        private void serializer_UnknownElement(object sender, XmlElementEventArgs e)
        {
            Console.WriteLine("Unknown Element \"" + e.Element.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
            throw new Exception("Unknown Element \"" + e.Element.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
        }
        private void serializer_UnknownNode(object sender, XmlNodeEventArgs e)
        {
            Console.WriteLine("Unknown Node \"" + e.Name + "\" found at line number \"" + e.LineNumber + "\" in position \"" + e.LinePosition + "\".");
        }
        private void serializer_UnreferencedObject(object sender, UnreferencedObjectEventArgs e)
        {
            Console.WriteLine("Unreferenced Object: ID = \"" + e.UnreferencedId + "\" Unreferenced Object = \"" + e.UnreferencedObject + "\".");
        }

        [DllImport("Kernel32")]
        private extern static Boolean CloseHandle(IntPtr handle);

        IntPtr handle;
        bool disposed = false;

        /// <summary>
        /// Runs the cleanup once, then tells the garbage collector to skip the finalizer, since
        /// nothing is left for it to release.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        void Dispose(bool disposing)
        {
            // The disposed flag makes repeated calls do nothing, and the handle is zeroed after
            // closing so it is never closed twice.
            if (!disposed)
            {
                if (handle != IntPtr.Zero) CloseHandle(handle);
                handle = IntPtr.Zero;
            }
            disposed = true;
        }
        /// <summary>
        /// Finalizer path for objects that were never disposed explicitly. It passes false,
        /// although Dispose(bool) treats both values alike.
        /// </summary>
        ~ManifestXMLUtilities()
        {
            Dispose(false);
        }
    }
}
