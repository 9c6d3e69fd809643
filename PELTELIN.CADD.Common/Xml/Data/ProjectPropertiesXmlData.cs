using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>
    /// A project's properties (root element ProjectProperties): the financial project number, the
    /// project manager and description, its counties and its state roads.
    /// </summary>
    [Serializable]
    [XmlRoot("ProjectProperties")]
    public class ProjectPropertiesXmlData
    {
        public FinancialXmlData Financial { get; set; } = new FinancialXmlData();
        public string ProjectManager { get; set; } = "";
        public string ProjectDescription { get; set; } = "";
        public LocationsXmlData Locations { get; set; } = new LocationsXmlData();
        public StateRoadsXmlData StateRoads { get; set; } = new StateRoadsXmlData();

        public static ProjectPropertiesXmlData DeserializeProjectPropertiesXMLFile(string filePath)
        {
            using (FileStream stream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                return (ProjectPropertiesXmlData)new XmlSerializer(typeof(ProjectPropertiesXmlData)).Deserialize(stream);
            }
        }

        /// <summary>
        /// The financial project number as written on sheets, e.g. 123456-7-52-01.
        /// </summary>
        public string GetFinancialIdentificationNumber()
        {
            return Financial.Item + "-" + Financial.Segment + "-" + Financial.PhaseGroup + Financial.PhaseType + "-" + Financial.Sequence;
        }

        [Serializable]
        public class FinancialXmlData
        {
            [XmlAttribute] public string Item { get; set; } = "";
            [XmlAttribute] public string Segment { get; set; } = "";
            [XmlAttribute] public string PhaseGroup { get; set; } = "";
            [XmlAttribute] public string PhaseType { get; set; } = "";
            [XmlAttribute] public string Sequence { get; set; } = "";
        }

        [Serializable]
        public class LocationsXmlData
        {
            [XmlElement("Location")]
            public List<LocationXmlData> Location { get; set; } = new List<LocationXmlData>();
        }

        [Serializable]
        public class LocationXmlData
        {
            [XmlAttribute] public string CountyCode { get; set; } = "";
            [XmlAttribute] public string CountyName { get; set; } = "";
        }

        [Serializable]
        public class StateRoadsXmlData
        {
            [XmlElement("StateRoad")]
            public List<StateRoadXmlData> StateRoad { get; set; } = new List<StateRoadXmlData>();
        }

        [Serializable]
        public class StateRoadXmlData
        {
            [XmlAttribute] public string StateRoadNumber { get; set; } = "";
        }
    }
}
