/*
 * Loads, saves and queries a list of mappings that tie a feature code and a placeholder to a pick
 * list, stored as Mapping elements with three attributes under a FeatureCodePickListMappings root.
 * Deserialize and Serialize convert the whole object with XmlSerializer, while
 * GetFeatureCodePickList reads the file with LINQ to XML and returns only the entries for one
 * feature code.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace PELTELIN.Survey.FeatureCodes.Xml.Data
{
    [System.Serializable]
    [XmlRoot("FeatureCodePickListMappings")]
    public class FeatureCodePickListMappingXmlData
    {
        #region Methods
        public static FeatureCodePickListMappingXmlData Deserialize(string filePath)
        {
            FeatureCodePickListMappingXmlData featureCodePickListMapping;
            XmlSerializer xmlSerializer = new XmlSerializer(typeof(FeatureCodePickListMappingXmlData));

            // FileMode.Open requires the file to exist, so a missing path throws instead of
            // producing an empty object.
            using (FileStream fs = new FileStream(filePath, FileMode.Open))
            {
                featureCodePickListMapping = (FeatureCodePickListMappingXmlData)xmlSerializer.Deserialize(fs);
            }

            return featureCodePickListMapping;
        }

        public static void Serialize(FeatureCodePickListMappingXmlData featureCodePickListMappingXmlData, string outputFilePath)
        {
            XmlSerializer xmlSerializer = new XmlSerializer(typeof(FeatureCodePickListMappingXmlData));
            // StreamWriter creates the file or overwrites an existing one, so earlier contents are
            // replaced entirely.
            using (TextWriter tw = new StreamWriter(outputFilePath))
            {
                xmlSerializer.Serialize(tw, featureCodePickListMappingXmlData);
            }
        }
        public static List<Mapping> GetFeatureCodePickList(string filePath, string featureCode)
        {
            List<Mapping> mappings = new List<Mapping>();
            // A missing file gives an empty list instead of an error.
            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                // Matches Mapping elements at any depth using an exact, case-sensitive comparison;
                // every such element must carry FeatureCode because Value is read directly.
                var mapElements = xDocument.Descendants("Mapping").Where(item => item.Attribute("FeatureCode").Value == featureCode);
                foreach (var item in mapElements)
                {
                    // The explicit string casts turn an absent PlaceHolder or PickList attribute
                    // into null.
                    var mapping = new Mapping 
                    {   
                        FeatureCode = (string)item.Attribute("FeatureCode"),
                        PlaceHolder = (string)item.Attribute("PlaceHolder"),
                        PickList = (string)item.Attribute("PickList") 
                    };

                    mappings.Add(mapping);
                }
            }
            return mappings;
        }
        #endregion
        #region Properties
        /// <summary>
        /// XmlElement places each entry directly under the root as a Mapping element with no
        /// wrapping element; the initializer keeps the list non-null when the file has no entries.
        /// </summary>
        [XmlElement("Mapping")]
        public List<Mapping> Mappings = new List<Mapping>();
        #endregion

    }
    [System.Serializable]
    public class Mapping
    {
        #region Properties
        [XmlAttribute("FeatureCode")]
        public string FeatureCode { get; set; }

        [XmlAttribute("PlaceHolder")]
        public string PlaceHolder { get; set; }

        [XmlAttribute("PickList")]
        public string PickList { get; set; }
        #endregion
    }
}
