/*
 * Defines the XML shape of an SSO manifest and reads and writes it. SSOManifestXMLData is the root
 * element, with three attributes and a ForeignSheets element whose ForeignSheet children each
 * describe one sheet file. SSOManifestXMLUtilities maps a file to that object graph and back with
 * XmlSerializer, and it logs unknown content to the console instead of failing.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;                         // Required to Use the XmlSerializer Class.
using System.IO;
using System.Runtime.InteropServices;

namespace WeldaNia
{
    /*
     * Class for building & serializing SSO manifest XML data.
     */
    [XmlRootAttribute("SSOManifest")]
    [Serializable()]
    public class SSOManifestXMLData
    {
        /// <summary>
        /// Initializers run whenever an instance is created, including when the serializer builds
        /// one before reading a file, so attributes missing from the file keep these
        /// construction-time values.
        /// </summary>
        private string projectKey = "";
        /// <summary>
        /// Version of the assembly containing this code at the moment of construction, in the form
        /// major.minor.build.revision.
        /// </summary>
        private string softwareVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        /// <summary>
        /// Round-trip format "o": ISO 8601 local time with fractional seconds and the UTC offset.
        /// </summary>
        private string createDateTime = DateTime.Now.ToString("o");
        /// <summary>
        /// Starts non-null, so a new manifest serializes an empty ForeignSheets element and callers
        /// can add sheets without creating the wrapper.
        /// </summary>
        private ForeignSheetsXMLData foreignSheets = new ForeignSheetsXMLData();

        [XmlAttributeAttribute]
        public String ProjectKey
        {
            get { return projectKey; }
            set { projectKey = value; }
        }

        [XmlAttributeAttribute]
        public String SoftwareVersion
        {
            get { return softwareVersion; }
            set { softwareVersion = value; }
        }

        [XmlAttributeAttribute]
        public String CreateDateTime
        {
            get { return createDateTime; }
            set { createDateTime = value; }
        }

        /*
         * Class for building & accessing foreign sheet data.
         */
        [Serializable]
        public class ForeignSheetsXMLData
        {
            /// <summary>
            /// XmlElement on the list writes each item as its own ForeignSheet element directly
            /// inside ForeignSheets, with no extra list wrapper. On read, each ForeignSheet element
            /// is appended to this list.
            /// </summary>
            private List<ForeignSheetXMLData> foreignSheetsList = new List<ForeignSheetXMLData>();

            [XmlElement("ForeignSheet")]
            public List<ForeignSheetXMLData> ForeignSheetsList
            {
                get { return foreignSheetsList; }
                set { foreignSheetsList = value; }
            }
        }

        [XmlElement("ForeignSheets")]
        public ForeignSheetsXMLData ForeignSheets
        {
            get { return foreignSheets; }
            set { foreignSheets = value; }
        }

        /// <summary>
        /// One sheet entry, in which each property becomes a child element of ForeignSheet in
        /// declaration order.
        /// </summary>
        [Serializable]
        public class ForeignSheetXMLData
        {
            /// <summary>
            /// String fields default to a single space, so an unset value is written as an element
            /// holding one space, not as an empty element.
            /// </summary>
            private string filePath = " ";
            /// <summary>
            /// The two dates have no initializer, so an unset date holds DateTime.MinValue and is
            /// serialized as that value.
            /// </summary>
            DateTime createDate;
            DateTime modifiedDate;
            private string componentRefId = " ";
            private string componentName = " ";
            private string sheetNumber = " ";
            private string sheetTitle = " ";
            private string sheetName = " ";
            private string sheetDescription = " ";
            private string county = " ";
            private string roadNumber = " ";

            [XmlElement("FilePath")]
            public String FilePath
            {
                get { return filePath; }
                set { filePath = value; }
            }

            [XmlElement("CreateDate")]
            public DateTime CreateDate
            {
                get { return createDate; }
                set { createDate = value; }
            }

            [XmlElement("ModifiedDate")]
            public DateTime ModifiedDate
            {
                get { return modifiedDate; }
                set { modifiedDate = value; }
            }

            [XmlElement("ComponentRefId")]
            public String ComponentRefId
            {
                get { return componentRefId; }
                set { componentRefId = value; }
            }

            [XmlElement("ComponentName")]
            public String ComponentName
            {
                get { return componentName; }
                set { componentName = value; }
            }

            [XmlElement("SheetNumber")]
            public String SheetNumber
            {
                get { return sheetNumber; }
                set { sheetNumber = value; }
            }

            [XmlElement("SheetTitle")]
            public String SheetTitle
            {
                get { return sheetTitle; }
                set { sheetTitle = value; }
            }

            [XmlElement("SheetName")]
            public String SheetName
            {
                get { return sheetName; }
                set { sheetName = value; }
            }

            [XmlElement("SheetDescription")]
            public String SheetDescription
            {
                get { return sheetDescription; }
                set { sheetDescription = value; }
            }

            [XmlElement("County")]
            public String County
            {
                get { return county; }
                set { county = value; }
            }

            [XmlElement("RoadNumber")]
            public String RoadNumber
            {
                get { return roadNumber; }
                set { roadNumber = value; }
            }
        }
    }

    /*
     * Class for SSOManifest XML format utilities.
     */
    public class SSOManifestXMLUtilities : IDisposable
    {
        [DllImport("Kernel32")]
        private extern static Boolean CloseHandle(IntPtr handle);

        private IntPtr handle;
        private Boolean disposed = false;

        /// <summary>
        /// Opens the file with FileStream's default read sharing, and a missing file throws.
        /// Content the type does not model is logged by the handlers and skipped.
        /// </summary>
        public SSOManifestXMLData DeserializeSSOManifestXMLFile(string ssoManifestFilePath)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(SSOManifestXMLData));
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            SSOManifestXMLData ssoManifestXMLData = null;

            using (FileStream fileStream = new FileStream(ssoManifestFilePath, FileMode.Open, FileAccess.Read))
            {
                ssoManifestXMLData = (SSOManifestXMLData)serializer.Deserialize(fileStream);
            }

            return ssoManifestXMLData;
        }

        /// <summary>
        /// Replaces any existing file at ssoManifestFilePath. The writer is closed on success and
        /// on failure, and any exception is rethrown to the caller.
        /// </summary>
        public void SerializeSSOManifestXMLFile(SSOManifestXMLData ssoManifestXMLData, string ssoManifestFilePath)
        {
            System.IO.TextWriter writer = null;
            try
            {
                // Create an XmlSerializer for the type.
                XmlSerializer serializer = new XmlSerializer(typeof(SSOManifestXMLData));
                serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
                serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
                serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
                serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

                // Serialize this instance of the Class to a StreamWriter.
                writer = new StreamWriter(ssoManifestFilePath);
                serializer.Serialize(writer, ssoManifestXMLData);
                writer.Close();
            }
            catch (Exception e)
            {
                // writer is still null if the failure came before or during StreamWriter creation,
                // for example from the serializer constructor or from a path that cannot be
                // opened.
                if (writer != null)
                {
                    writer.Close();
                }
                throw e;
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
            // SuppressFinalize keeps the finalizer from repeating the cleanup after an explicit
            // call.
            GC.SuppressFinalize(this);
        }

        private void Dispose(Boolean disposing)
        {
            if (!this.disposed)
            {
                // Runs only on the first call, and handle is zeroed after closing so it is never
                // closed twice.
                if (handle != IntPtr.Zero) CloseHandle(handle);
                handle = IntPtr.Zero;
            }

            disposed = true;
        }

        ~SSOManifestXMLUtilities()
        {
            Dispose(false);
        }
    }
}
