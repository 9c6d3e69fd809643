/*
 * Reads and writes signatory XML files and finds them in a project. GetSignatoryFilesList scans
 * the project's _meta_info folder for XML files whose names begin with a signatory prefix and
 * carry an underscore-separated YYYYMMDD date. DeserializeSignatoryXMLFile loads each such file
 * into SignatoryXMLData, and GetSignatoryXMLDataBySignedFile narrows a loaded list to the entries
 * that list a given signed file. Unknown XML content is logged to the console and not treated as
 * an error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;                         // Required to Use the XmlSerializer Class.
using System.IO;
using System.Runtime.InteropServices;

namespace WeldaNia
{
    /*
     * Class for signatory XML format utilities.
     */
    public class SignatoryXMLUtilities : IDisposable
    {
        [DllImport("Kernel32")]
        private extern static Boolean CloseHandle(IntPtr handle);

        private IntPtr handle;
        private Boolean disposed = false;

        public SignatoryXMLData DeserializeSignatoryXMLFile(string signatoryXmlFilePath)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(SignatoryXMLData));
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            SignatoryXMLData signatoryXmlData = null;

            // FileShare.ReadWrite lets this read succeed while another process holds the file open
            // for writing.
            using (FileStream fileStream = new FileStream(signatoryXmlFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                signatoryXmlData = (SignatoryXMLData)serializer.Deserialize(fileStream);
            }

            return signatoryXmlData;
        }

        /// <summary>
        /// StreamWriter creates or truncates the target, so afterwards the file holds only this
        /// object's XML.
        /// </summary>
        public void SerializeSignatoryXMLFile(SignatoryXMLData signatoryXMLData, string signatoryXmlFilePath)
        {
            // Set up a serializer that reports unexpected content.
            XmlSerializer serializer = new XmlSerializer(typeof(SignatoryXMLData));
            serializer.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
            serializer.UnknownElement += new XmlElementEventHandler(serializer_UnknownElement);
            serializer.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
            serializer.UnreferencedObject += new UnreferencedObjectEventHandler(serializer_UnreferencedObject);

            using (TextWriter signatoryWriter = new StreamWriter(signatoryXmlFilePath))
            {
                // Write the signatory data to the target file.
                serializer.Serialize(signatoryWriter, signatoryXMLData);
            }
        }

        /// <summary>
        /// Returns the full paths of matching files in directory enumeration order, or an empty
        /// list when _meta_info does not exist.
        /// </summary>
        public List<string> GetSignatoryFilesList(string projectRootDirectory)
        {
            List<string> signatoryFilesList = new List<string>();
            string projectMetaInfoDir = projectRootDirectory + "\\_meta_info";
            if (Directory.Exists(projectMetaInfoDir))
            {
                DirectoryInfo projectMetaInfoDirInfo = new DirectoryInfo(projectMetaInfoDir);
                FileInfo[] projectMetaInfoDirFiles = projectMetaInfoDirInfo.GetFiles("*.xml");

                foreach (FileInfo file in projectMetaInfoDirFiles)
                {
                    // Upper-casing makes the prefix test case-insensitive, so pe_... and PE_...
                    // both match.
                    string upcaseXmlFileName = file.Name.ToUpper();
                    if (upcaseXmlFileName.StartsWith("PE") || upcaseXmlFileName.StartsWith("PSM") ||
                        upcaseXmlFileName.StartsWith("GE") ||
                        upcaseXmlFileName.StartsWith("LA") || upcaseXmlFileName.StartsWith("RA") ||
                        upcaseXmlFileName.StartsWith("ID") || upcaseXmlFileName.StartsWith("SS"))
                    {
                        // Removes the first dot and the three characters after it, which drops
                        // .XML when the name has only one dot.
                        int idx = upcaseXmlFileName.IndexOf(".");
                        string signatureFileName = upcaseXmlFileName.Remove(idx, 4);

                        //remove signatory designation(PE/PSM/LA/RA/ID/SS/GE) from file name
                        idx = signatureFileName.IndexOf("_") + 1;
                        // Trace: PE_YYYYMMDD_REST.XML became PE_YYYYMMDD_REST, and this takes
                        // YYYYMMDD_REST after the first underscore. With no underscore, IndexOf
                        // gives -1, idx becomes 0 and the whole name is kept.
                        string dateAndTime = signatureFileName.Substring(idx);

                        //get only date in YYYYMMDD format
                        idx = dateAndTime.IndexOf("_");
                        // If no further underscore follows, the file is skipped.
                        if (idx < 0) continue;
                        // Keeps the text before the next underscore, which is YYYYMMDD in the
                        // trace above.
                        string date = dateAndTime.Remove(idx);

                        //check if date is in correct YYYYMMDD format
                        if (date.Length < 8) continue;
                        // Only the first 8 characters are parsed, so a longer date part such as
                        // YYYYMMDDX still passes if those 8 are valid.
                        int year, month, day;
                        if (!int.TryParse(date.Substring(0, 4), out year)) continue;
                        // A file whose date part is shorter than 8 characters or not numeric
                        // is skipped, and the listing goes on.
                        if (!int.TryParse(date.Substring(4, 2), out month)) continue;
                        if (!int.TryParse(date.Substring(6, 2), out day)) continue;
                        // Accepts years 1901 to 2050, months 1 to 12 and days 1 to 31, with the
                        // same day bound for every month.
                        if (year > 1900 && year <= 2050 && month > 0 && month <= 12 && day > 0 && day <= 31)
                        {
                            signatoryFilesList.Add(file.FullName);
                        }
                    }
                }
            }
            return signatoryFilesList;
        }

        /// <summary>
        /// Returns each signatory once if it lists signedFilePath among its signed file URLs,
        /// keeping input order. The comparison is exact and case-sensitive.
        /// </summary>
        public List<SignatoryXMLData> GetSignatoryXMLDataBySignedFile(List<SignatoryXMLData> signatoryXMLDataListIn, string signedFilePath)
        {
            List <SignatoryXMLData> signatoryXMLDataListOut = new List<SignatoryXMLData>();
            foreach(SignatoryXMLData signatoryXMLData in signatoryXMLDataListIn)
            {
                foreach(SignatoryXMLData.SignedFileXMLData signedFileXMLData in signatoryXMLData.SignedFiles.SignedFileData)
                {
                    if (signedFileXMLData.URL == signedFilePath)
                    {
                        signatoryXMLDataListOut.Add(signatoryXMLData);
                        // Stops at the first matching URL, so a signatory that lists the file
                        // twice is added only once.
                        break;
                    }
                }
            }

            return signatoryXMLDataListOut;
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

        ~SignatoryXMLUtilities()
        {
            Dispose(false);
        }
    }
}
