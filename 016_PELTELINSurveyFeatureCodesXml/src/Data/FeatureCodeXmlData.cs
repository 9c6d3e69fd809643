/*
 * Holds one feature code definition as ten string fields, filled from the attributes of a
 * FeatureCode element by SOLVETRASettingXml.GetFeatureCodeXmlData.
 */
namespace PELTELIN.Survey.FeatureCodes.Xml.Data
{
    public class FeatureCodeXmlData
    {
        #region Properties
        public string FcType { get; set; }
        public string Geometry { get; set; }
        public string Units { get; set; }
        public string Feature { get; set; }
        public string Alias { get; set; }
        public string Prompt { get; set; }
        public string DtmAttrib { get; set; }
        public string Zone { get; set; }
        public string PointPrefix { get; set; }
        public string BuilderTemplate { get; set; }
        #endregion

        #region Constructor
        /// <summary>
        /// Leaves every field null; the reader calls this through an object initializer and then
        /// sets each field from an attribute, and any field whose attribute is absent stays null.
        /// </summary>
        public FeatureCodeXmlData()
        {
        }

        /// <summary>
        /// Assigns each argument to its field in parameter order, with no checks.
        /// </summary>
        public FeatureCodeXmlData(string fcType, string geometry, string units, string feature, string alias, string prompt, string dtmAttrib, string zone, string pointPrefix, string builderTemplate)
        {
            FcType = fcType;
            Geometry = geometry;
            Units = units;
            Feature = feature;
            Alias = alias;
            Prompt = prompt;
            DtmAttrib = dtmAttrib;
            Zone = zone;
            PointPrefix = pointPrefix;
            BuilderTemplate = builderTemplate;
        }
        #endregion
    }
}
