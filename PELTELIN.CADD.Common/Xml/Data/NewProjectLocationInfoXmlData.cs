using System;
using System.IO;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>
    /// Where a newly created project lives: its folder and its project-properties XML file
    /// (root element NewProjectLocationInfo).
    /// </summary>
    [Serializable]
    [XmlRoot("NewProjectLocationInfo")]
    public class NewProjectLocationInfoXmlData
    {
        public string ProjectDirectoryPath { get; set; } = "";
        public string ProjectPropertiesXmlFilePath { get; set; } = "";

        public static NewProjectLocationInfoXmlData DeserializeNewProjectLocationInfoXmlData(string filePath)
        {
            using (FileStream stream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                return (NewProjectLocationInfoXmlData)new XmlSerializer(typeof(NewProjectLocationInfoXmlData)).Deserialize(stream);
            }
        }
    }
}
