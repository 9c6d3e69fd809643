/*
 * Places one point a given fraction of the way along the straight line from a first reference
 * point to a second. The fraction comes from the PercentDist parameter expression, where 0.5 gives
 * the midpoint. The point exists only when both reference points do.
 */
namespace BelviRen.GsaGeometry.Points_Complex
{
using System;
using System.Collections.Generic;
using System.ComponentModel;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen;
using System.Collections;
using System.Xml.Serialization;
using BelviRen.Autodesk.Civil.Runtime;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.InterpolatedPoint)]
    [GeometrySubcategory("Interpolation")]
    public class InterpolatedPoint : PointGeometryBase
    {
        #region ctor
        public InterpolatedPoint()
        {
            // A new instance has -1 as its second reference id and 0.5 as its fraction.
            this.RefPoint2 = "-1";
            this.PercentDist = "0.5";
        }
        #endregion
        #region Properties
        [Param("Reference Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string RefPoint2 { get; set; }

        [Param("PercentDist", false, true, true, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.DoublePercent }, null, Category = "Geometry")]
        public string PercentDist { get; set; }
        #endregion
        #region overrides
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;
            // Renames the inherited RefPoint label to set it apart from the second reference;
            // returns true only for that property.
            if (propertyName == "RefPoint")
            {
                NewDisplayName = "Reference Point 1 Id";
            }
            return NewDisplayName != string.Empty;
        }
        /// <summary>
        /// Reports the InterpolatedPoint type code.
        /// </summary>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.InterpolatedPoint; }

        public override bool IsGetGeometryImplemented() { return true; }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            ISaPointBase sp = null;
        
            double mySide = SaRtUtils.GetSide()();

            bool sp1Exists = false;
            ISaPointBase sp1 = SaRtUtils.GetRefPoint()(this.RefPoint, out sp1Exists);

            bool sp2Exists = false;
            // Both points are read and combined even when one is missing; the Exists flag below
            // records that.
            ISaPointBase sp2 = SaRtUtils.GetRefPoint()(this.RefPoint2, out sp2Exists); 
            
            
            System.Windows.Vector dist = (sp2.ToPoint()-sp1.ToPoint());
            var pctParsed= 0.5;
            // The parse result is not checked, so pctParsed holds whatever the helper writes out.
            SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.PercentDist, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out pctParsed);
            // For example, from (0, 100) to (10, 90) with 0.25, the vector (10, -10) becomes (2.5,
            // -2.5), giving the point (2.5, 97.5).
            dist *= pctParsed;
            var newPt = sp1.ToPoint() + dist;


            sp = new SaPointBase();
            // X and Y of the result map to offset and elevation.
            sp.Offset = newPt.X;
            sp.Elevation = newPt.Y;
            sp.Id = int.Parse(this.PointId);
            sp.GeometryId = this.GeometryId;
            sp.Codes = SaRtUtils.GetParamValue()(base.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide);
            sp.SetGeom(this);
            // Exists is true only if both reference points exist.
            sp.Exists = (sp1Exists && sp2Exists) ? true : false;

            Points = new ISaPointBase[] { sp };
            Links = null;
            Shapes = null;
            return true;
        }
        #endregion

    }
}
