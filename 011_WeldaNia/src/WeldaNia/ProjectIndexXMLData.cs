/*
 * Defines the object tree that XmlSerializer maps to a project index document with root element
 * PROJECT. The root carries the project directory path and a manual-sheet-order flag as
 * attributes. It also holds a ComponentMetadata block listing numbered plan components, and one
 * FileSheetInfo element per file, each with a nested SheetInfo block for that file's sheet. Every
 * serialized member is a public get/set property over a private field, which the serializer needs
 * in order to both read and write it. The constructor seeds the component list with default
 * entries so a new index starts with them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Windows.Forms;

namespace WeldaNia
{
    #region "Project Index File Classes"

    [System.Xml.Serialization.XmlRootAttribute("PROJECT")]
    public class ProjectIndexXMLData
    {

        #region "Private Member Functions"

        /// <summary>
        /// Defaults to false. A value type is always written, so a fresh index emits
        /// ManualSheetOrder="false", and values read back must be XML booleans such as "true" or
        /// "false".
        /// </summary>
        private bool manualSheetOrder = false;

        /// <summary>
        /// Starts empty rather than null, so a fresh index still writes a PATH attribute; the
        /// serializer leaves out null strings.
        /// </summary>
        private string projectRootDirectoryPath = "";

        private ComponentMetaData componentMetadata = new ComponentMetaData();

        private List<FileSheetInfoData> fileSheetInfoList = new List<FileSheetInfoData>();

        #endregion

        #region "Public Member Functions"

        [XmlAttribute("PATH")]
        public string ProjectRootDirectoryPath
        {
            get { return projectRootDirectoryPath; }
            set { projectRootDirectoryPath = value; }
        }

        [XmlAttribute("ManualSheetOrder")]
        public bool ManualSheetOrder
        {
            get { return manualSheetOrder; }
            set { manualSheetOrder = value; }
        }

        [XmlElement("ComponentMetadata")]
        public ComponentMetaData ComponentMetadata
        {
            get { return componentMetadata; }
            set { componentMetadata = value; }
        }

        /// <summary>
        /// Because the list carries XmlElement instead of XmlArray, its items are written as
        /// repeated FileSheetInfo elements directly under PROJECT with no wrapping element. An
        /// empty list writes none.
        /// </summary>
        [XmlElement("FileSheetInfo")]
        public List<FileSheetInfoData> FileSheetInfo
        {
            get { return fileSheetInfoList; }
            set { fileSheetInfoList = value; }
        }


        #endregion

        #region Sub Classes

        public class ComponentMetaData
        {
            /// <summary>
            /// Holds a Ref_id, not a name; the default "0" matches the Primary Component entry that
            /// the outer constructor adds.
            /// </summary>
            private string primaryComponent = "0";
            [XmlAttribute("primary_component")]
            public string PrimaryComponent
            {
                get { return primaryComponent; }
                set { primaryComponent = value; }
            }

            private ComponentsData components = new ComponentsData();
            [XmlElement("Components")]
            public ComponentsData Components
            {
                get { return components; }
                set { components = value; }
            }
        }

        public class ComponentsData
        {
            private List<ComponentData> componentlist = new List<ComponentData>();
            /// <summary>
            /// Uses the same flat layout: each entry becomes a Component element directly inside
            /// Components.
            /// </summary>
            [XmlElement("Component")]
            public List<ComponentData> ComponentList
            {
                get { return componentlist; }
                set { componentlist = value; }
            }
        }

        public class ComponentData
        {
            /// <summary>
            /// Both attributes stay null until set, and a null attribute is omitted on output.
            /// </summary>
            private string ref_id;
            [XmlAttribute("ref_id")]
            public string Ref_id
            {
                get { return ref_id; }
                set { ref_id = value; }
            }

            private string name;
            [XmlAttribute("name")]
            public string Name
            {
                get { return name; }
                set { name = value; }
            }
        }
        
        /// <summary>
        /// Every value here except SheetInfo is a child element rather than an attribute, so each
        /// appears as Discipline, Path, Name and so on inside FileSheetInfo.
        /// </summary>
        public class FileSheetInfoData
        {
            private string discipline;
            private string filePath;
            private string fileName;
            private string fileExtension;
            /// <summary>
            /// Kept as text exactly as read from the XML; nothing here parses it or checks it as a
            /// number.
            /// </summary>
            private string fileSize;
            /// <summary>
            /// Each file entry starts with its own empty SheetInfo object, so an entry with no
            /// sheet values set still writes an empty SheetInfo element.
            /// </summary>
            private SheetInfoData sheetInfo = new SheetInfoData();

            [XmlElement("Discipline")]
            public string Discipline
            {
                get { return discipline; }
                set { discipline = value; }
            }

            [XmlElement("Path")]
            public string FilePath
            {
                get { return filePath; }
                set { filePath = value; }
            }

            [XmlElement("Name")]
            public string FileName
            {
                get { return fileName; }
                set { fileName = value; }
            }

            [XmlElement("Extension")]
            public string FileExtension
            {
                get { return fileExtension; }
                set { fileExtension = value; }
            }

            [XmlElement("FileSize")]
            public string FileSize
            {
                get { return fileSize; }
                set { fileSize = value; }
            }

            [XmlElement("SheetInfo")]
            public SheetInfoData SheetInfo
            {
                get { return sheetInfo; }
                set { sheetInfo = value; }
            }
        }

        public class SheetInfoData
        {
            private string sheetNumber;
            private string legacyNumberOrder;
            private string componentRefId;
            private string sheetDescription;
            private string sortOrder;
            private string plotFilePath;

            [XmlElement("Number")]
            public string SheetNumber
            {
                get { return sheetNumber; }
                set { sheetNumber = value; }
            }

            [XmlElement("NumberOrder")]
            public string LegacyNumberOrder
            {
                get { return legacyNumberOrder; }
                set { legacyNumberOrder = value; }
            }

            /// <summary>
            /// From here on, the XML element names differ from the property names. ComponentRefId
            /// reads and writes SheetOrder, SheetDescription uses Complete, SortOrder uses Override
            /// and PlotFilePath uses Postscript. Documents must use the element names.
            /// </summary>
            [XmlElement("SheetOrder")]
            public string ComponentRefId
            {
                get { return componentRefId; }
                set { componentRefId = value; }
            }

            [XmlElement("Complete")]
            public string SheetDescription
            {
                get { return sheetDescription; }
                set { sheetDescription = value; }
            }

            [XmlElement("Override")]
            public string SortOrder
            {
                get { return sortOrder; }
                set { sortOrder = value; }
            }

            [XmlElement("Postscript")]
            public string PlotFilePath
            {
                get { return plotFilePath; }
                set { plotFilePath = value; }
            }

        }

        #endregion

        /// <summary>
        /// Adds twelve default components with Ref_id "0" through "10" plus "99", each as a new
        /// ComponentData object so no entry is shared. The serializer also calls this constructor
        /// before reading a document, so a document without ComponentMetadata keeps these defaults.
        /// </summary>
        public ProjectIndexXMLData()
        {
            //Default Component Definitions
            ComponentData component = new ComponentData();
            component.Ref_id = "0";
            component.Name = "Primary Component";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "1";
            component.Name = "Roadway Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "2";
            component.Name = "Signing and Pavement Marking Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "3";
            component.Name = "Signalization Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "4";
            component.Name = "Intelligent Transportation System (ITS) Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "5";
            component.Name = "Lighting Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "6";
            component.Name = "Landscape Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "7";
            component.Name = "Architectural Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "8";
            component.Name = "Structures Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "9";
            component.Name = "Utility Joint Participation Agreement Plans";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            component.Ref_id = "10";
            component.Name = "Right of Way Maps";
            componentMetadata.Components.ComponentList.Add(component);
            component = new ComponentData();
            // The last entry skips from 10 to 99. Nothing in this class looks components up by
            // Ref_id, so their position in the list is simply insertion order.
            component.Ref_id = "99";
            component.Name = "Unknown";
            componentMetadata.Components.ComponentList.Add(component);
        }

    }
    #endregion
}
