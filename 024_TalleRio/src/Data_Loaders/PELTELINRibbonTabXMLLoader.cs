using System.IO;
using System.Xml.Serialization;
using TalleRio.Data_Classes;

namespace TalleRio.Data_Loaders
{
    /// <summary>
    /// Reads the ribbon description (root element PELTELINRibbonTab) into the data classes.
    /// </summary>
    public static class PELTELINRibbonTabXMLLoader
    {
        public static RibbonTabData DeserializePELTELINRibbonTabXMLFile(string filePath, FileAccess fileAccess)
        {
            using (FileStream stream = new FileStream(filePath, FileMode.Open, fileAccess))
            {
                return (RibbonTabData)new XmlSerializer(typeof(RibbonTabData)).Deserialize(stream);
            }
        }
    }
}
