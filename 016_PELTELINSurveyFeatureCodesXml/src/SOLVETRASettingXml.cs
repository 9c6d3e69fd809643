/*
 * Reads every FeatureCode element of a settings file, at any depth and in document order, into a
 * list of FeatureCodeXmlData with one object per element. A missing file gives an empty list.
 */
using System.Collections.Generic;
using PELTELIN.Survey.FeatureCodes.Xml.Data;
using System.IO;
using System.Xml.Linq;
using System.Linq;

namespace PELTELIN.Survey.FeatureCodes.Xml
{
    public class SOLVETRASettingXml
    {
        public static List<FeatureCodeXmlData> GetFeatureCodeXmlData(string filePath)
        {
            var featureCodeXmlDatas = new List<FeatureCodeXmlData>();

            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                var mainElements = xDocument.Descendants("FeatureCode").Select(item => item);

                foreach(var item in mainElements)
                {
                    // Each snake_case attribute maps to its matching property, and the explicit
                    // string cast yields null for an absent attribute, so elements with only some
                    // attributes still load without error.
                    var SOLVETRAFeatureCode = new FeatureCodeXmlData
                    {
                        FcType = (string)item.Attribute("fc_type"),
                        Geometry = (string)item.Attribute("geometry"),
                        Units = (string)item.Attribute("units"),
                        Feature = (string)item.Attribute("feature"),
                        Alias = (string)item.Attribute("alias"),
                        Prompt = (string)item.Attribute("prompt"),
                        DtmAttrib = (string)item.Attribute("dtm_attrib"),
                        Zone = (string)item.Attribute("zone"),
                        PointPrefix = (string)item.Attribute("point_prefix"),
                        BuilderTemplate = (string)item.Attribute("builder_template")
                    };
                    // Repeated elements are not merged; each one adds its own entry.
                    featureCodeXmlDatas.Add(SOLVETRAFeatureCode);
                }
            }

            return featureCodeXmlDatas;
        }
    }
}
