/*
 * Defines the object tree that XmlSerializer maps to a signature document with root element
 * Signature. The root records the application name and the running assembly's version as
 * attributes. A Header follows with processing time and date, a professional's type, number and
 * name, and a description. After it comes a Project.Files list of files, each with a description,
 * SHA-1 value and URL. String setters trim their input, and file entries compare equal by URL
 * regardless of case.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Reflection;

namespace WeldaNia
{
    #region "Signatory Sheet File Classes"

    /// <summary>
    /// SerializableAttribute concerns runtime serializers; XmlSerializer takes its names from the
    /// XmlRoot, XmlAttribute and XmlElement attributes.
    /// </summary>
    [System.SerializableAttribute]
    [XmlRootAttribute("Signature")]
	public class SignatoryXMLData
    {
        #region "Private Member Functions"
		
		private string softwareVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
		private string createdBy = "WeldaNia";
        private HeaderXMLData headerData = new HeaderXMLData();
        private FileXMLData signedFiles = new FileXMLData();
        #endregion
        #region "Public Member Functions"
        [XmlAttribute("Version")]
        public string SoftwareVersion
        {
            get { return softwareVersion; }
            // Trim strips leading and trailing whitespace, so " 1.0 " is stored as "1.0". A null
            // value throws NullReferenceException instead of being stored, and the same holds for
            // every trimming setter below.
            set { softwareVersion = value.Trim(); }
        }
        [XmlAttribute("Application")]
        public string CreatedBy
        {
            get { return createdBy; }
            set { createdBy = value.Trim(); }
        }
        [XmlElement("Header")]
        public HeaderXMLData HeaderData
        {
            get { return headerData; }
            set { headerData = value; }
        }
        [XmlElement("Project.Files")]
        public FileXMLData SignedFiles
        {
            get { return signedFiles; }
            set { signedFiles = value; }
        }
        #endregion
        public SignatoryXMLData()
        {

        }

		#region Sub Classes

        [System.SerializableAttribute]
        public class HeaderXMLData
        {
            private ProcessedXMLData processedData = new ProcessedXMLData();
            [XmlElement("Processed")]
            public ProcessedXMLData ProcessedData
            {
                get { return processedData; }
                set { processedData = value; }
            }
            private ProfessionalXMLData processionalData = new ProfessionalXMLData();
            [XmlElement("Professional")]
            public ProfessionalXMLData ProcessionalData
            {
                get { return processionalData; }
                set { processionalData = value; }
            }
            private string description = "";
            [XmlElement("Description")]
            public string Description
            {
                get { return description; }
                set { description = value.Trim(); }
            }
            
            
        }
        [System.Serializable()]
        public class ProcessedXMLData
        {
            private string time="";
            [XmlElement("Time")]
            public string Time
            {
                get { return time; }
                set { time = value.Trim(); }
            }
            private string date="";
            [XmlElement("Date")]
            public string Date
            {
                get { return date; }
                set { date = value.Trim(); }
            }
        }
        [System.Serializable()]
        public class ProfessionalXMLData
        {
            private string type="";
            [XmlElement("Type")]
            public string Type
            {
                get { return type; }
                set { type = value.Trim(); }
            }
            private string number="";
            [XmlElement("Number")]
            public string Number
            {
                get { return number; }
                set { number = value.Trim(); }
            }
            private string name="";
            [XmlElement("Name")]
            public string Name
            {
                get { return name; }
                set { name = value.Trim(); }
            }
            
        }
        [System.Serializable()]
        public class FileXMLData
        {
            /// <summary>
            /// Items are written as repeated File elements directly inside Project.Files. The list
            /// starts empty and writes no File element until entries are added.
            /// </summary>
            private List<SignedFileXMLData> signedFileData = new List<SignedFileXMLData>();
            [XmlElement("File")]
            public List<SignedFileXMLData> SignedFileData
            {
                get { return signedFileData; }
                set { signedFileData = value; }
            }
        }

        [System.SerializableAttribute] 
        public class SignedFileXMLData
        {
            private string description="";
            [XmlElement("Description")]
            public string Description
            {
                get { return description; }
                set { description = value.Trim(); }
            }
            private string sha1="";
            /// <summary>
            /// Stored as trimmed text; nothing in this class computes or checks the hash.
            /// </summary>
            [XmlElement("SHA-1")]
            public string SHA1
            {
                get { return sha1; }
                set { sha1 = value.Trim(); }
            }

            private string url="";
            [XmlElement("URL")]
            public string URL
            {
                get { return url; }
                set { url = value.Trim(); }
            }

            /// <summary>
            /// XmlIgnore keeps this out of the XML, and Equals and GetHashCode ignore it, so it
            /// exists only in memory.
            /// </summary>
            [XmlIgnore]
			public int value;
			
            public override bool Equals(Object other)
            {
                // The class defines no == operator, so this is a reference check: the same
                // instance returns true without comparing fields.
                if (this == other)
                {
                    return true;
                }

                // The as-cast yields null both for null and for any other type, so either case
                // returns false.
                SignedFileXMLData obj2 = other as SignedFileXMLData;
                if (obj2 == null)
                {
                    return false;
                }

                // Only URL decides equality; Description, SHA1 and value are not compared.
                // Upper-casing both sides makes "docs/a.pdf" and "DOCS/A.PDF" equal.
                if (this.URL.ToUpper() != obj2.URL.ToUpper())
                {
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Derived from URL in the same way Equals compares it.
            /// </summary>
            public override int GetHashCode()
            {
                // Upper-casing here keeps equal objects on equal hashes, so HashSet and Dictionary
                // treat case variants of one URL as a single key.
                return this.URL.ToUpper().GetHashCode();
            }
        }
        #endregion
    }
    #endregion
}
