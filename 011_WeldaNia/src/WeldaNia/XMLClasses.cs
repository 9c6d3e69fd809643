using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Reflection;

namespace WeldaNia
{
    /// <summary>
    /// Convenience class that defines the object model of the "/_meta_info/manifest.xml".
    /// All properties of this class are initialized to an empty or initial value.
    /// The class is used to serialize and deserialize the "/_meta_info/manifest.xml".
    /// The class usually is paired with the XML serializer class to read and write to the "/_meta_info/manifest.xml".
    /// </summary>
    [XmlRootAttribute("Manifest")]
    public class ManifestXMLData
    {
        /// <summary>
        /// hard-coded with tool type name
        /// </summary>
        private string projectType = "AutoCAD";

        /// <summary>
        /// hard-coded
        /// </summary>
        private string applicationMode = "PELTELIN";

        /// <summary>
        /// Property that represents the attributes of the project tag of the manifest. Defaults to the AssemblyName.
        /// </summary>
        private string createdBy = Assembly.GetExecutingAssembly().GetName().Name;

        /// <summary>
        /// Sets the version attribute of the manifest project tag. Defaults to the assembly version.
        /// </summary>
        private string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();

        /// <summary>
        /// Sub set representation of the delivery
        /// </summary>
        private SubSetXMLData subSetData = new SubSetXMLData();

        /// <summary>
        /// XML data that represents the "Header" elements of the Manifest XML file.
        /// </summary>
        private ManifestXMLHeaderData manifestHeaderXMLData = new ManifestXMLHeaderData();

        /// <summary>
        /// List of XML data that represents the "*.File" elements.
        /// </summary>
        private List<ProjectFile> projectFiles = new List<ProjectFile>();

        /// <summary>
        /// Ctor - All properties are either set to empty or initialized with constants from this assembly
        /// </summary>
        public ManifestXMLData()
        {

        }

        /// <summary>
        /// Manifest attribute
        /// </summary>
        [XmlAttribute]
        public string ProjectType
        {
            get { return projectType; }
            // Setting null throws here because of Trim; deserialization reaches this setter only
            // when the attribute is present.
            set { projectType = value.Trim(); }
        }

        /// <summary>
        /// Manifest attribute
        /// </summary>
        [XmlAttribute]
        public string ApplicationMode
        {
            get { return applicationMode; }
            set { applicationMode = value.Trim(); }
        }

        /// <summary>
        /// Manifest attribute
        /// </summary>
        [XmlAttribute]
        public string CreatedBy
        {
            get { return createdBy; }
            set { createdBy = value.Trim(); }
        }

        /// <summary>
        /// Manifest attribute
        /// </summary>
        [XmlAttribute]
        public string Version
        {
            get { return version; }
            set { version = value.Trim(); }
        }

        /// <summary>
        /// With IsNullable false, a null SubSetData is left out of the output rather than written
        /// with xsi:nil.
        /// </summary>
        [XmlElement("SubSet", IsNullable = false)]
        public SubSetXMLData SubSetData
        {
            get { return subSetData; }
            set { subSetData = value; }
        }

        [XmlElement("Header")]
        public ManifestXMLHeaderData ManifestHeaderXMLData
        {
            get { return manifestHeaderXMLData; }
            set { manifestHeaderXMLData = value; }
        }

        /// <summary>
        /// Written as a "Project.Files" element with one "File" child per entry.
        /// </summary>
        [XmlArray("Project.Files"), XmlArrayItem("File")]
        public List<ProjectFile> ProjectFiles
        {
            get { return projectFiles; }
            set { projectFiles = value; }
        }

        /// <summary>
        /// Fields start empty, so a new manifest writes empty SubSet elements rather than leaving
        /// them out.
        /// </summary>
        public class SubSetXMLData
        {
            private string parentDeliveryKey = "";
            private string parentDate = "";
            private string parentTime = "";
            private string subSetUsage = "";

            [XmlElement("ParentDeliveryKey")]
            public string ParentDeliveryKey
            {
                get { return parentDeliveryKey; }
                set { parentDeliveryKey = value; }
            }

            [XmlElement("ParentDate")]
            public string ParentDate
            {
                get { return parentDate; }
                set { parentDate = value; }
            }

            [XmlElement("ParentTime")]
            public string ParentTime
            {
                get { return parentTime; }
                set { parentTime = value; }
            }

            [XmlElement("SubSetUsage")]
            public string SubSetUsage
            {
                get { return subSetUsage; }
                set { subSetUsage = value; }
            }
        }

        /// <summary>
        /// Convenience class that defines the object model of the "Header" tag and all of its elements.
        /// Intended for serializing the "/_meta_info/manifest.xml" file.
        /// All properties of this class are initialized to an empty or initial value.
        /// </summary>
        public class ManifestXMLHeaderData
        {
            private ProjectIdFileXmlData projectIdFile = new ProjectIdFileXmlData();
            private List<ProjectFile> signatureFiles = new List<ProjectFile>();
            private ProcessedXmlData processed = new ProcessedXmlData();
            
            /// <summary>
            /// Encapsulated object representing the "ProjectID.File" tag
            /// </summary>
            [XmlElement("ProjectID.File")]
            public ProjectIdFileXmlData ProjectIdFile
            {
                get { return projectIdFile; }
                set { projectIdFile = value; }
            }

            /// <summary>
            /// Encapsulated object representing the "Signature.Files" tag
            /// </summary>
            [XmlArray("Signature.Files"), XmlArrayItem("File")]
            public List<ProjectFile> SignatureFiles
            {
                get { return signatureFiles; }
                set { signatureFiles = value; }
            }

            /// <summary>
            /// Encapsulated object representing the "Processed" tag
            /// </summary>
            [XmlElement("Processed")]
            public ProcessedXmlData Processed
            {
                get { return processed; }
                set { processed = value; }
            }
        }
        
        /// <summary>
        /// The setters trim, so a null value from code throws; values read from XML are stored
        /// without surrounding whitespace.
        /// </summary>
        public class ProjectIdFileXmlData
        {
            private string uRL = "";

            /// <summary>
            /// Encapsulated object representing the element "/Manifest/Header/ProjectID.File/URL"
            /// Defaults to empty string
            /// </summary>
            [XmlElement("URL")]
            public string URL
            {
                get { return uRL; }
                set { uRL = value.Trim(); }
            }

            private string peddsKey = "";

            /// <summary>
            /// Encapsulated object representing the element "/Manifest/Header/ProjectID.File/PeddsKey".
            /// Defaults to empty string
            /// </summary>
            [XmlElement("PeddsKey")] 
            public string PeddsKey
            {
                get { return peddsKey; }
                set { peddsKey = value.Trim(); }
            }
        }

        /// <summary>
        /// Convenience class that defines the object model of the "Processed" tag and all of its elements.
        /// Intended for serializing the "/_meta_info/manifest.xml" file.
        /// All properties of this class are initialized to an empty or initial value.
        /// </summary>
        public class ProcessedXmlData
        {
            private ProcessedByXmlData proccesedBy = new ProcessedByXmlData();
            private string date = "";
            private string time = "";
            private string description = "";

            [XmlElement("By")]
            public ProcessedByXmlData ProccesedBy
            {
                get { return proccesedBy; }
                set { proccesedBy = value; }
            }

            [XmlElement("Date")]
            public string Date
            {
                get { return date; }
                set { date = value.Trim(); }
            }
            
            [XmlElement("Time")]
            public string Time
            {
                get { return time; }
                set { time = value.Trim(); }
            }
            
            [XmlElement("Description")]
            public string Description
            {
                get { return description; }
                set { description = value.Trim(); }
            }

        }

        /// <summary>
        /// Convenience class that defines the object model of the "By" tag and all of its elements.
        /// Intended for serializing the "/_meta_info/manifest.xml" file.
        /// All properties of this class are initialized to an empty or initial value.
        /// </summary>
        public class ProcessedByXmlData
        {
            private string name = "";
            private string title = "";

            [XmlElement("Name")]
            public string Name
            {
                get { return name; }
                set { name = value.Trim(); }
            }

            [XmlElement("Title")]
            public string Title
            {
                get { return title; }
                set { title = value.Trim(); }
            }
        }

        /// <summary>
        /// Convenience class that defines the object model of elements used as a container in the Project "*.Files".
        /// Intended for serializing the "/_meta_info/manifest.xml" file.
        /// All properties of this class are initialized to an empty or initial value.
        /// </summary>
        public class FileXML
        {
            private ProjectFile projectFile = new ProjectFile();

            [XmlElement("File")]
            public ProjectFile ProjectFile
            {
                get { return projectFile; }
                set { projectFile = value; }
            }
        }
        
        /// <summary>
        /// Convenience class that defines the object model of the "File" tag and all of its elements.
        /// Intended for serializing the "/_meta_info/manifest.xml" file.
        /// All properties of this class are initialized to an empty or initial value.
        /// </summary>
        public class ProjectFile
        {
            /// <summary>
            /// Used only as the hash code and never serialized, so it is not restored on reading
            /// and stays 0 unless set from code.
            /// </summary>
            [XmlIgnore]
            public int value;

            private string url = "";

            [XmlElement("URL")]
            public string URL
            {
                get { return url; }
                set { url = value.Trim(); }
            }

            private string sha1 = "";

            [XmlElement("SHA-1")]
            public string SHA1
            {
                get { return sha1; }
                set { sha1 = value.Trim(); }
            }

            /// <summary>
            /// Two files are equal when their URLs match ignoring case; SHA1 is not compared, so
            /// List.Contains and Remove treat a changed file as the same.
            /// </summary>
            public override bool Equals(object other)
            {
                // Uses reference equality, since ProjectFile does not overload ==.
                if (this == other)
                    return true;

                ProjectFile otherFile = other as ProjectFile;
                if (otherFile == null)
                    return false;

                if(this.URL.ToUpper() != otherFile.URL.ToUpper())
                    return false;

                return true;
            }

            /// <summary>
            /// Two files can be Equal yet have different hash codes, so hashed collections such as
            /// HashSet or Dictionary may miss matches unless value is kept in step with URL.
            /// </summary>
            public override int GetHashCode()
            {
                return value;
            }
            
        }
    }

    /// <summary>
    /// Convenience class that defines the object model of the "/Resources/ComponentDefinitions.xml" file.
    /// All properties of this class are initialized to an empty or initial value.
    /// The class is used to serialize and deserialize the "/Resources/ComponentDefinitions.xml" file that contains
    /// the components for a default empty project during project creation.
    /// </summary>
    public class ComponentsXMLData
    {
        /// <summary>
        /// List of XML data that represents the "Component" elements.
        /// </summary>
        [XmlElement("Components")]
        public List<ComponentData> ComponentsList
        {
            get { return componentsList; }
            set { componentsList = value; }
        }

        /// <summary>
        /// List of XML data that represents the "Component" elements.
        /// </summary>
        private List<ComponentData> componentsList = new List<ComponentData>();

        /// <summary>
        /// Convenience class that defines the object model of the "Component" tag and all of its elements.
        /// Intended for serializing the "/Resources/ComponentDefinitions.xml" file.
        /// All properties of this class are initialized to an empty or initial value.
        /// </summary>
        public class ComponentData
        {
            /// <summary>
            /// Encapsulated object representing the attribute "/Components/Component/REF_ID"
            /// </summary>
            private string ref_id;

            /// <summary>
            /// Encapsulated object representing the attribute "/Components/Component/Name"
            /// </summary>
            private string name;

            /// <summary>
            /// Encapsulated object representing the attribute "/Components/Component/Prefix"
            /// </summary>
            private string prefix;

            /// <summary>
            /// These attribute names match those read by GetDefaultSheetComponents.
            /// </summary>
            [XmlAttribute("ref_id")]
            public string ReferrenceId
            {
                get { return ref_id; }
                set { ref_id = value; }
            }

            [XmlAttribute("name")]
            public string ComponentName
            {
                get { return name; }
                set { name = value; }
            }

            [XmlAttribute("prefix")]
            public string DefaultPrefix
            {
                get { return prefix; }
                set { prefix = value; }
            }            
        }
    }



    /// <summary>
    /// Convenience class that defines the object model of the "Resources/Counties.xml".
    /// All properties of this class are initialized to an empty or initial value.
    /// The class is used to serialize and deserialize the "Assembly Location/Resources/Counties.xml"
    /// The class usually is paired with the XML serializer class to read from the "Assembly Location/Resources/Counties.xml".
    /// </summary>
    public class CountiesXMLData
    {
        /// <summary>
        /// List of counties from the "Resources/Countiess.xml" file
        /// </summary>
        [XmlElement("Counties")]
        public List<CountyData> CountiesList
        {
            get { return countiesList; }
            set { countiesList = value; }
        }


        /// <summary>
        /// List of counties from the "Resources/Countiess.xml" file
        /// </summary>
        private List<CountyData> countiesList = new List<CountyData>();


        /// <summary>
        /// Convenience class that defines the object model of the "County" tag defined in "Resources/Counties.xml" file
        /// </summary>
        public class CountyData
        {
            private string countyCode;

            /// <summary>
            /// Encapsulated object representing the attribute "/Counties/County/CountyCode"
            /// </summary>
            [XmlAttribute("CountyCode")]
            public string CountyCode
            {
                get { return countyCode; }
                set { countyCode = value; }
            }


            private string countyName;

            /// <summary>
            /// Encapsulated object representing the element "/Counties/County/CountyName"
            /// </summary>
            [XmlElement("CountyName")]
            public string CountyName
            {
                get { return countyName; }
                set { countyName = value; }
            }
        }
    }

}
