/*
 * Places a single point with the fixed id "1" as the subassembly's origin, carrying evaluated
 * point codes. GetGeometry emits only that point, with no links or shapes. GetMyPointIds and the
 * label text expose the same id. IntellassemblyOrigin derives from this class and adds to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using System.Xml.Serialization;
using SybeTraUiAttributes.PropertyGrid;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry
{
    [Serializable()]
    [GeometrySubcategory("Origin")]
    [MinimumFeatureSet(FeatureSetEnum.Unlicensed)]
    [GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.Origin)]
    public class Origin
        : BelviRen.GsaGeometry.GsaGeometryBase
    {
        public Origin()
        {
            PointCodes = string.Empty;
            GeometryId = 0;
        }

        #region Input Params

        /// <summary>
        /// The id is always "1", and the setter discards any value, so derived classes and label
        /// lookups can rely on it.
        /// </summary>
        [Param("Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string PointId { get { return "1"; } set { } }

        [Param("Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string PointCodes { get; set; }
        #endregion

        #region Overrides
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Origin;
        }
        /// <summary>
        /// Returns an empty string for any id other than PointId. Otherwise it returns "(1)", plus
        /// " Codes: " and the evaluated codes when codes are set.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string ret = string.Empty;
            if (Id == this.PointId)
            {
                StringBuilder desc = new StringBuilder();
                desc = desc.Append("(" + this.PointId + ")");
                if (this.PointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.PointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);

                    desc = desc.Append(" Codes: ");
                    desc = desc.Append(codes);
                }
                
                ret = desc.ToString();
                desc.Length = 0;
                desc = null;
            }
            return ret;
        }

        public override List<string> GetMyPointIds()
        {
            return new string[] { this.PointId }.ToList();
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Codes are evaluated with the reference point fixed at 1 and the side at 1.0, so they
            // do not depend on the side in use.
            string actualCodes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), 1 /*refPt*/, 1.0/*Side*/);
            SaPointBase originP = new SaPointBase();

            // The origin point exists in every mode. No offset or elevation is assigned to it
            // here.
            originP.Exists = true; 
            originP.GeometryId = GeometryId;
            originP.Id = int.Parse(this.PointId);
            originP.Codes = actualCodes;
            originP.PointType = PointTypeEnum.Origin;
            originP.SetGeom(this);
            originP.IsOrigin = true;
            Points = new ISaPointBase[] { originP };                    
            Links = null;
            Shapes = null;
            return true;
        }
        #endregion
    }
}
