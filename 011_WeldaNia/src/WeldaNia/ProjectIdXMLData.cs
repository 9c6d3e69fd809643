/*
 * Models a project identification record as a tree of plain objects that
 * System.Xml.Serialization.XmlSerializer reads and writes. The root is a PELTELINProjectID element
 * with five attributes and seven child sections. Every node creates its child objects and lists in
 * field initializers. A fresh instance therefore serializes as a complete skeleton of empty
 * strings, false flags and a few fixed defaults, and a document that omits an element leaves that
 * default in place when read. Most string setters trim their input, and the contract date setter
 * also rewrites slash-separated input. Two methods at the end join identification fields into
 * identifier strings.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace WeldaNia
{
    /// <summary>
    /// XmlSerializer ignores [Serializable]. It relies on the public implicit parameterless
    /// constructor and the public get/set properties below, so adding a constructor with parameters
    /// would also require keeping a parameterless one.
    /// </summary>
    [Serializable]
    [XmlRoot("PELTELINProjectID")]
    public class ProjectIdXMLData
    {
        /// <summary>
        /// These three text defaults are written as attributes unless overwritten; on reading, an
        /// attribute present in the document replaces them through the trimming setters.
        /// </summary>
        private string applicationMode = "PELTELIN";
        private string projectType = "AutoCAD";
        private string xmlVersion = "FDOTXML4.0";
        /// <summary>
        /// Taken per instance from the version of the assembly containing this class. A newly built
        /// object records the running build, while a deserialized one ends up with the version
        /// stored in the file.
        /// </summary>
        private string softwareVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        /// <summary>
        /// Local creation time in the round-trip "o" format, which includes fractional seconds and
        /// the offset. Deserialization first stamps the current time here and then replaces it only
        /// if the CreateDateTime attribute is present.
        /// </summary>
        private string createDateTime = System.DateTime.Now.ToString("o");
        /// <summary>
        /// Each section is created eagerly so callers can reach, for example,
        /// Identification.Financial.Item without null checks. It also means the serializer writes
        /// every section even when it is empty.
        /// </summary>
        private IdentificationXmlData identification = new IdentificationXmlData();
        private LocationXmlData location = new LocationXmlData();
        private DisciplinesXmlData disciplines = new DisciplinesXmlData();
        private BridgesXmlData bridges = new BridgesXmlData();
        private DescriptionXmlData description = new DescriptionXmlData();
        private ManagementXmlData management = new ManagementXmlData();
        private LocationAddressXmlData locationAddress = new LocationAddressXmlData();

        /// <summary>
        /// Trimming setters call value.Trim(), so assigning null throws NullReferenceException
        /// rather than storing it; an empty attribute in a document arrives as an empty string.
        /// </summary>
        [XmlAttribute]
        public string ApplicationMode { get { return applicationMode; } set { applicationMode = value.Trim(); } }
        [XmlAttribute]
        public string ProjectType { get { return projectType; } set { projectType = value.Trim(); } }
        [XmlAttribute]
        public string XMLVersion { get { return xmlVersion; } set { xmlVersion = value.Trim(); } }
        [XmlAttribute]
        public string SoftwareVersion { get { return softwareVersion; } set { softwareVersion = value.Trim(); } }
        [XmlAttribute]
        public string CreateDateTime { get { return createDateTime; } set { createDateTime = value.Trim(); } }
        /// <summary>
        /// Object-valued setters store the reference as given, with no null check. A null section
        /// is left out when writing and makes the two methods at the end throw.
        /// </summary>
        [XmlElement("Identification")]
        public IdentificationXmlData Identification { get { return identification; } set { identification = value; } }
        [XmlElement("Location")]
        public LocationXmlData Location { get { return location; } set { location = value; } }
        [XmlElement("Disciplines")]
        public DisciplinesXmlData Disciplines { get { return disciplines; } set { disciplines = value; } }
        [XmlElement("Bridges")]
        public BridgesXmlData Bridges { get { return bridges; } set { bridges = value; } }
        [XmlElement("Description")]
        public DescriptionXmlData Description { get { return description; } set { description = value; } }
        [XmlElement("Management")]
        public ManagementXmlData Management { get { return management; } set { management = value; } }
        [XmlElement("LocationAddress")]
        public LocationAddressXmlData LocationAddress { get { return locationAddress; } set { locationAddress = value; } }

        /// <summary>
        /// Holds the keys that GetFinancialProjectId and GetFederalAidNumber assemble into
        /// identifiers.
        /// </summary>
        [Serializable]
        public class IdentificationXmlData
        {
            private string projectKey = "";
            private FinancialXmlData financial = new FinancialXmlData();
            private FederalAidNumberXmlData federalAidNumber = new FederalAidNumberXmlData();
            private ContractXmlData contract = new ContractXmlData();
            /// <summary>
            /// Defaults to "As-Bid", and unlike the other string properties in this class its
            /// setter does not trim, so surrounding whitespace from a document or a caller is kept.
            /// </summary>
            private string usage = "As-Bid";

            [XmlElement("ProjectKey")]
            public string ProjectKey { get { return projectKey; } set { projectKey = value.Trim(); } }
            [XmlElement("Financial")]
            public FinancialXmlData Financial { get { return financial; } set { financial = value; } }
            [XmlElement("FederalAidNumber")]
            public FederalAidNumberXmlData FederalAidNumber { get { return federalAidNumber; } set { federalAidNumber = value; } }
            [XmlElement("Contract")]
            public ContractXmlData Contract { get { return contract; } set { contract = value; } }
            [XmlElement("Usage")]
            public string Usage { get { return usage; } set { usage = value; } }
        }

        /// <summary>
        /// Five parts of the financial project identifier, kept as strings so leading zeros
        /// survive. GetFinancialProjectId joins them in field order and puts PhaseGroup and
        /// PhaseType together with no separator.
        /// </summary>
        [Serializable]
        public class FinancialXmlData
        {
            private string item = "";
            private string segment = "";
            private string phaseGroup = "";
            private string phaseType = "";
            private string sequence = "";

            [XmlElement("Item")]
            public string Item { get { return item; } set { item = value.Trim(); } }
            [XmlElement("Segment")]
            public string Segment { get { return segment; } set { segment = value.Trim(); } }
            [XmlElement("PhaseGroup")]
            public string PhaseGroup { get { return phaseGroup; } set { phaseGroup = value.Trim(); } }
            [XmlElement("PhaseType")]
            public string PhaseType { get { return phaseType; } set { phaseType = value.Trim(); } }
            [XmlElement("Sequence")]
            public string Sequence { get { return sequence; } set { sequence = value.Trim(); } }
        }

        [Serializable]
        public class FederalAidNumberXmlData
        {
            private string fANRoute = "";
            private string fANImprovement = "";
            /// <summary>
            /// This is the only non-empty default in this class, so even an otherwise blank
            /// instance contributes this text as the last part of GetFederalAidNumber.
            /// </summary>
            private string fANType = "A: STATEWIDE";

            [XmlElement("FANRoute")]
            public string FANRoute { get { return fANRoute; } set { fANRoute = value.Trim(); } }
            [XmlElement("FANImprovement")]
            public string FANImprovement { get { return fANImprovement; } set { fANImprovement = value.Trim(); } }
            [XmlElement("FANType")]
            public string FANType { get { return fANType; } set { fANType = value.Trim(); } }
        }

        [Serializable]
        public class ContractXmlData
        {
            private string number = "";
            /// <summary>
            /// Written as the text true or false; an InHouse element whose text does not parse as a
            /// boolean makes XmlSerializer throw while reading.
            /// </summary>
            private bool inHouse = false;
            private string date = "";

            [XmlElement("Number")]
            public string Number { get { return number; } set { number = value.Trim(); } }
            [XmlElement("InHouse")]
            public bool InHouse { get { return inHouse; } set { inHouse = value; } }
            /// <summary>
            /// Rewrites slash-separated input into dash-separated order: three parts p0/p1/p2
            /// become p2-p0-p1, with the first two left-padded with '0' to at least two characters,
            /// so "a/b/c" is stored as "c-0a-0b". No part is checked for digits or range, and
            /// longer parts are not shortened. Input that does not split into exactly three parts,
            /// such as text already in dash form or an empty string, is stored trimmed and
            /// otherwise unchanged, so a value written and read back stays the same.
            /// </summary>
            [XmlElement("Date")]
            public string Date
            {
                get { return date; }
                set
                {
                    string input = value.Trim();
                    // Split keeps empty entries, so "a//c" still counts as three parts and becomes
                    // "c-0a-00", while "a/b/c/d" has four parts and is stored as typed.
                    string[] dateArray = input.Split('/');
                    if (dateArray.Length == 3)
                    {
                        date = dateArray[2] + "-" + dateArray[0].PadLeft(2, '0') + "-" + dateArray[1].PadLeft(2, '0');
                    }
                    else
                    {
                        date = input;
                    }
                }
            }
        }

        /// <summary>
        /// Groups the designation with two repeating lists, which start empty so an instance
        /// without segments or roads still has non-null lists to iterate.
        /// </summary>
        [Serializable]
        public class LocationXmlData
        {
            private string designation = "";
            private SegmentsXmlData segments = new SegmentsXmlData();
            private StateRoadsXmlData stateRoads = new StateRoadsXmlData();

            [XmlElement("Designation")]
            public string Designation { get { return designation; } set { designation = value.Trim(); } }
            [XmlElement("Segments")]
            public SegmentsXmlData Segments { get { return segments; } set { segments = value; } }
            [XmlElement("StateRoads")]
            public StateRoadsXmlData StateRoads { get { return stateRoads; } set { stateRoads = value; } }
        }

        /// <summary>
        /// [XmlElement] on a List property writes each item as its own Segment element directly
        /// inside Segments, with no extra array wrapper; this class supplies the Segments container
        /// element around them.
        /// </summary>
        [Serializable]
        public class SegmentsXmlData
        {
            /// <summary>
            /// An empty list produces an empty Segments element, and reading collects every Segment
            /// child in document order.
            /// </summary>
            private List<SegmentXmlData> segment = new List<SegmentXmlData>();

            [XmlElement("Segment")]
            public List<SegmentXmlData> Segment { get { return segment; } set { segment = value; } }
        }

        /// <summary>
        /// County, section and mile post values are stored as trimmed text, so numeric formatting
        /// such as leading zeros or decimal places is kept exactly as given.
        /// </summary>
        [Serializable]
        public class SegmentXmlData
        {
            private string countyCode = "";
            private string countyName = "";
            private string section = "";
            private string subSection = "";
            private string begMilePost = "";
            private string endMilePost = "";

            [XmlElement("CountyCode")]
            public string CountyCode { get { return countyCode; } set { countyCode = value.Trim(); } }
            [XmlElement("CountyName")]
            public string CountyName { get { return countyName; } set { countyName = value.Trim(); } }
            [XmlElement("Section")]
            public string Section { get { return section; } set { section = value.Trim(); } }
            [XmlElement("SubSection")]
            public string SubSection { get { return subSection; } set { subSection = value.Trim(); } }
            [XmlElement("BegMilePost")]
            public string BegMilePost { get { return begMilePost; } set { begMilePost = value.Trim(); } }
            [XmlElement("EndMilePost")]
            public string EndMilePost { get { return endMilePost; } set { endMilePost = value.Trim(); } }
        }

        /// <summary>
        /// Follows the same container pattern as SegmentsXmlData: StateRoad items appear as
        /// repeated elements under one StateRoads element.
        /// </summary>
        [Serializable]
        public class StateRoadsXmlData
        {
            private List<StateRoadXmlData> stateRoad = new List<StateRoadXmlData>();

            [XmlElement("StateRoad")]
            public List<StateRoadXmlData> StateRoad { get { return stateRoad; } set { stateRoad = value; } }

        }

        [Serializable]
        public class StateRoadXmlData
        {
            private string number = "";

            [XmlElement("Number")]
            public string Number { get { return number; } set { number = value.Trim(); } }
        }

        /// <summary>
        /// Holds one flag per discipline, each written as its own true/false element and false by
        /// default, so a document that lists only some disciplines leaves the rest false.
        /// </summary>
        [Serializable]
        public class DisciplinesXmlData
        {
            private bool administration = false;
            private bool architectural = false;
            private bool asBuilt = false;
            private bool construction = false;
            private bool contracts = false;
            private bool drainage = false;
            private bool environmental = false;
            private bool estimates = false;
            private bool geotechnical = false;
            private bool landscaping = false;
            private bool lighting = false;
            private bool maintenance = false;
            private bool mot = false;
            private bool permits = false;
            private bool planning = false;
            private bool projectManagement = false;
            private bool qualityAssurance = false;
            private bool rightOfWay = false;
            private bool roadway = false;
            private bool shop = false;
            private bool signalization = false;
            private bool signingMarking = false;
            private bool soils = false;
            private bool specifications = false;
            private bool structures = false;
            private bool survey = false;
            private bool trafficOperations = false;
            private bool utilities = false;

            [XmlElement("Administration")]
            public bool Administration { get { return administration; } set { administration = value; } }
            [XmlElement("Architectural")]
            public bool Architectural { get { return architectural; } set { architectural = value; } }
            [XmlElement("AsBuilt")]
            public bool AsBuilt { get { return asBuilt; } set { asBuilt = value; } }
            [XmlElement("Construction")]
            public bool Construction { get { return construction; } set { construction = value; } }
            [XmlElement("Contracts")]
            public bool Contracts { get { return contracts; } set { contracts = value; } }
            [XmlElement("Drainage")]
            public bool Drainage { get { return drainage; } set { drainage = value; } }
            [XmlElement("Environmental")]
            public bool Environmental { get { return environmental; } set { environmental = value; } }
            [XmlElement("Estimates")]
            public bool Estimates { get { return estimates; } set { estimates = value; } }
            [XmlElement("Geotechnical")]
            public bool Geotechnical { get { return geotechnical; } set { geotechnical = value; } }
            [XmlElement("Landscaping")]
            public bool Landscaping { get { return landscaping; } set { landscaping = value; } }
            [XmlElement("Lighting")]
            public bool Lighting { get { return lighting; } set { lighting = value; } }
            [XmlElement("Maintenance")]
            public bool Maintenance { get { return maintenance; } set { maintenance = value; } }
            [XmlElement("MOT")]
            public bool MOT { get { return mot; } set { mot = value; } }
            [XmlElement("Permits")]
            public bool Permits { get { return permits; } set { permits = value; } }
            [XmlElement("Planning")]
            public bool Planning { get { return planning; } set { planning = value; } }
            [XmlElement("ProjectManagement")]
            public bool ProjectManagement { get { return projectManagement; } set { projectManagement = value; } }
            [XmlElement("QualityAssurance")]
            public bool QualityAssurance { get { return qualityAssurance; } set { qualityAssurance = value; } }
            [XmlElement("RightOfWay")]
            public bool RightOfWay { get { return rightOfWay; } set { rightOfWay = value; } }
            [XmlElement("Roadway")]
            public bool Roadway { get { return roadway; } set { roadway = value; } }
            [XmlElement("Shop")]
            public bool Shop { get { return shop; } set { shop = value; } }
            [XmlElement("Signalization")]
            public bool Signalization { get { return signalization; } set { signalization = value; } }
            [XmlElement("SigningMarking")]
            public bool SigningMarking { get { return signingMarking; } set { signingMarking = value; } }
            [XmlElement("Soils")]
            public bool Soils { get { return soils; } set { soils = value; } }
            [XmlElement("Specifications")]
            public bool Specifications { get { return specifications; } set { specifications = value; } }
            [XmlElement("Structures")]
            public bool Structures { get { return structures; } set { structures = value; } }
            [XmlElement("Survey")]
            public bool Survey { get { return survey; } set { survey = value; } }
            [XmlElement("TrafficOperations")]
            public bool TrafficOperations { get { return trafficOperations; } set { trafficOperations = value; } }
            [XmlElement("Utilities")]
            public bool Utilities { get { return utilities; } set { utilities = value; } }
        }

        /// <summary>
        /// Container for repeated elements named Bridge rather than BridgeData; only the XmlElement
        /// name decides the XML shape.
        /// </summary>
        [Serializable]
        public class BridgesXmlData
        {
            private List<BridgeXmlData> bridgeData = new List<BridgeXmlData>();

            [XmlElement("Bridge")]
            public List<BridgeXmlData> BridgeData { get { return bridgeData; } set { bridgeData = value; } }
        }

        /// <summary>
        /// These fields and those in DescriptionXmlData have no access modifier and are therefore
        /// private, like the explicitly private fields elsewhere.
        /// </summary>
        [Serializable]
        public class BridgeXmlData
        {
            string number = "";
            string on = "";
            string over = "";

            [XmlElement("Number")]
            public string Number { get { return number; } set { number = value.Trim(); } }
            [XmlElement("On")]
            public string On { get { return on; } set { on = value.Trim(); } }
            [XmlElement("Over")]
            public string Over { get { return over; } set { over = value.Trim(); } }
        }

        [Serializable]
        public class DescriptionXmlData
        {
            string general = "";
            /// <summary>
            /// KeyWords is a single string, not a list, so any separation between keywords lives in
            /// the text itself.
            /// </summary>
            string keyWords = "";
            string comments = "";

            [XmlElement("General")]
            public string General { get { return general; } set { general = value.Trim(); } }
            [XmlElement("KeyWords")]
            public string KeyWords { get { return keyWords; } set { keyWords = value.Trim(); } }
            [XmlElement("Comments")]
            public string Comments { get { return comments; } set { comments = value.Trim(); } }
        }

        [Serializable]
        public class ManagementXmlData
        {
            private string pelteLinManager = "";
            private ProjectByXmlData projectBy = new ProjectByXmlData();
            private ProfessionalsOfRecordXmlData professionalsOfRecord = new ProfessionalsOfRecordXmlData();

            /// <summary>
            /// The element name is all capitals while the field name is not; renaming the property
            /// or field leaves the XML unchanged as long as the XmlElement name stays.
            /// </summary>
            [XmlElement("PELTELINManager")]
            public string PELTELINManager { get { return pelteLinManager; } set { pelteLinManager = value.Trim(); } }
            [XmlElement("ProjectBy")]
            public ProjectByXmlData ProjectBy { get { return projectBy; } set { projectBy = value; } }
            [XmlElement("ProfessionalsOfRecord")]
            public ProfessionalsOfRecordXmlData ProfessionalsOfRecord { get { return professionalsOfRecord; } set { professionalsOfRecord = value; } }
        }

        [Serializable]
        public class ProjectByXmlData
        {
            private string firmName = "";
            private string vendorNumber = "";

            [XmlElement("FirmName")]
            public string FirmName { get { return firmName; } set { firmName = value.Trim(); } }
            [XmlElement("VendorNumber")]
            public string VendorNumber { get { return vendorNumber; } set { vendorNumber = value.Trim(); } }
        }

        /// <summary>
        /// Container for repeated ProfessionalOfRecord elements, read in document order and written
        /// in list order.
        /// </summary>
        [Serializable]
        public class ProfessionalsOfRecordXmlData
        {
            private List<ProfessionalOfRecordXmlData> professionalOfRecordData = new List<ProfessionalOfRecordXmlData>();

            [XmlElement("ProfessionalOfRecord")]
            public List<ProfessionalOfRecordXmlData> ProfessionalOfRecordData { get { return professionalOfRecordData; } set { professionalOfRecordData = value; } }
        }

        [Serializable]
        public class ProfessionalOfRecordXmlData
        {
            private string name = "";
            private string areaOfResponsibility = "";

            [XmlElement("Name")]
            public string Name { get { return name; } set { name = value.Trim(); } }
            [XmlElement("AreaOfResponsibility")]
            public string AreaOfResponsibility { get { return areaOfResponsibility; } set { areaOfResponsibility = value.Trim(); } }
        }

        /// <summary>
        /// The property named Address is the list itself, and each item in it is an AddressXmlData
        /// written as one Address element.
        /// </summary>
        [Serializable]
        public class LocationAddressXmlData
        {
            private List<AddressXmlData> address = new List<AddressXmlData>();

            [XmlElement("Address")]
            public List<AddressXmlData> Address { get { return address; } set { address = value; } }
        }

        /// <summary>
        /// Every address part, ZipCode included, is text, so formats such as ZIP+4 pass through
        /// unchanged apart from trimming.
        /// </summary>
        [Serializable]
        public class AddressXmlData
        {
            private string address1 = "";
            private string address2 = "";
            private string address3 = "";
            private string city = "";
            private string county = "";
            private string state = "";
            private string zipCode = "";

            [XmlElement("Address1")]
            public string Address1 { get { return address1; } set { address1 = value.Trim(); } }
            [XmlElement("Address2")]
            public string Address2 { get { return address2; } set { address2 = value.Trim(); } }
            [XmlElement("Address3")]
            public string Address3 { get { return address3; } set { address3 = value.Trim(); } }
            [XmlElement("City")]
            public string City { get { return city; } set { city = value.Trim(); } }
            [XmlElement("County")]
            public string County { get { return county; } set { county = value.Trim(); } }
            [XmlElement("State")]
            public string State { get { return state; } set { state = value.Trim(); } }
            [XmlElement("ZipCode")]
            public string ZipCode { get { return zipCode; } set { zipCode = value.Trim(); } }
        }

        /// <summary>
        /// Builds Item-Segment-PhaseGroupPhaseType-Sequence from Identification.Financial. For
        /// example, Item "123456", Segment "1", PhaseGroup "5", PhaseType "2" and Sequence "01"
        /// give "123456-1-52-01". Empty parts are not skipped, so a fresh instance returns "---",
        /// and a null Identification or Financial throws NullReferenceException.
        /// </summary>
        public string GetFinancialProjectId()
        {
            return identification.Financial.Item + "-" + identification.Financial.Segment + "-" + identification.Financial.PhaseGroup + identification.Financial.PhaseType + "-" + identification.Financial.Sequence;
        }

        /// <summary>
        /// Joins FANImprovement, FANRoute and FANType with dashes, putting the improvement before
        /// the route although the class declares them the other way round. With the defaults the
        /// result is "--A: STATEWIDE"; with FANImprovement "X" and FANRoute "1" it is "X-1-A:
        /// STATEWIDE".
        /// </summary>
        public string GetFederalAidNumber()
        {
            return identification.FederalAidNumber.FANImprovement + "-" + identification.FederalAidNumber.FANRoute + "-" + identification.FederalAidNumber.FANType;
        }
    }
}
