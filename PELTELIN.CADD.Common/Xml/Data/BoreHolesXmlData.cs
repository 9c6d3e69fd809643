using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>
    /// Geotechnical borehole data, written and read with XmlSerializer. Each borehole is a
    /// &lt;BoreHole&gt; element whose text fields (Alignment among them) are attributes. Every text
    /// field starts as "" and every child object and list starts non-null.
    /// </summary>
    [Serializable]
    public class BoreHolesXmlData
    {
        public List<BoreHole> BoreHoles { get; set; } = new List<BoreHole>();
    }

    [Serializable]
    public class BoreHole
    {
        [XmlAttribute] public string BoreholeId { get; set; } = "";
        [XmlAttribute] public string Type { get; set; } = "";
        [XmlAttribute] public string BoringDate { get; set; } = "";
        [XmlAttribute] public string Alignment { get; set; } = "";
        [XmlAttribute] public string Station { get; set; } = "";
        [XmlAttribute] public string Offset { get; set; } = "";
        public BoreHoleLocation Location { get; set; } = new BoreHoleLocation();
        public BoreHoleDescription Description { get; set; } = new BoreHoleDescription();
        public List<Stratum> Strata { get; set; } = new List<Stratum>();
        public List<BlowCount> BlowCounts { get; set; } = new List<BlowCount>();
        public List<FluidLoss> FluidLosses { get; set; } = new List<FluidLoss>();
        public List<LabTest> LabTests { get; set; } = new List<LabTest>();
    }

    [Serializable]
    public class BoreHoleLocation
    {
        public string Elevation { get; set; } = "";
        public string VerticalDatum { get; set; } = "";
        public string StatePlaneZone { get; set; } = "";
        public string Northing { get; set; } = "";
        public string Easting { get; set; } = "";
        public string Latitude { get; set; } = "";
        public string Longitude { get; set; } = "";
    }

    [Serializable]
    public class BoreHoleDescription
    {
        public string CasingLength { get; set; } = "";
        public string GroutQuantity { get; set; } = "";
        public string Driller { get; set; } = "";
        public string Hammer { get; set; } = "";
        public string Rig { get; set; } = "";
        public string WaterElevationType { get; set; } = "";
        public string ZeroHourWaterDepth { get; set; } = "";
        public string ZeroHourWaterDate { get; set; } = "";
        public string TwentyFourWaterDepth { get; set; } = "";
        public string TwentyFourWaterDate { get; set; } = "";
        public string SeasonHiWaterDepth { get; set; } = "";
        public string SeasonHiWaterDate { get; set; } = "";
        public string ArtesianDepth { get; set; } = "";
        public string ArtesianHead { get; set; } = "";
        public List<BoreHoleCustomLabel> CustomLabels { get; set; } = new List<BoreHoleCustomLabel>();
    }

    [Serializable]
    public class Stratum
    {
        public string StratumId { get; set; } = "";
        public double Depth { get; set; }
        public string ElevationType { get; set; } = "";
        public string SoilPattern { get; set; } = "";
        public string SoilDescription { get; set; } = "";
        public string USCS { get; set; } = "";
        public string AASHTO { get; set; } = "";
    }

    [Serializable]
    public class BlowCount
    {
        public double Depth { get; set; }
        public string Count { get; set; } = "";
    }

    [Serializable]
    public class FluidLoss
    {
        public double Depth { get; set; }
        public double Percentage { get; set; }
    }

    /// <summary>
    /// One lab test of a sample. Sorting orders by start depth: as numbers when both parse,
    /// otherwise as text.
    /// </summary>
    [Serializable]
    public class LabTest : IComparable<LabTest>
    {
        public string SampleNumber { get; set; } = "";
        public string SampleType { get; set; } = "";
        public string StartDepth { get; set; } = "";
        public string EndDepth { get; set; } = "";
        public string Sample1 { get; set; } = "";
        public string Sample2 { get; set; } = "";
        public string Sample3 { get; set; } = "";
        public string Sample4 { get; set; } = "";
        public string Sample5 { get; set; } = "";
        public string Sample6 { get; set; } = "";
        public string Sample7 { get; set; } = "";
        public List<BoreHoleCustomLabel> CustomLabels { get; set; } = new List<BoreHoleCustomLabel>();

        public int CompareTo(LabTest other)
        {
            if (double.TryParse(StartDepth, out double start) && double.TryParse(other.StartDepth, out double otherStart))
            {
                return start.CompareTo(otherStart);
            }
            return string.CompareOrdinal(StartDepth, other.StartDepth);
        }
    }

    [Serializable]
    public class BoreHoleCustomLabel
    {
        public string Label { get; set; } = "";
        public string Value { get; set; } = "";
    }
}
