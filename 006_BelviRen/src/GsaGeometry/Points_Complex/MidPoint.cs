/*
 * Places one point halfway between two reference points: RefPoint, shown as Reference Point 1 Id,
 * and TargetPointId. GetGeometry halves the vector from point 1 to point 2 and adds it to point 1.
 * If either reference is missing, the point falls back onto point 1 with empty codes.
 */
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Windows;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MidPoint)]
    [GeometrySubcategory("Interpolation")]
    public class MidPoint : PointGeometryBase
    {
        public MidPoint()
            : base()
        {
            // A default of "-1" leaves the second reference unset until the user picks one.
            this.TargetPointId = "-1";
        }

        [Param("Reference Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string TargetPointId { get; set; }

        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;

            if (propertyName == "RefPoint")
            {
                NewDisplayName = "Reference Point 1 Id";
            }

            // Returns true only for RefPoint, whose label changes to match Reference Point 2 Id.
            // Every other property keeps its normal name.
            return NewDisplayName != string.Empty;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MidPoint;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            var Side = SaRtUtils.GetSide()();

            ISaPointBase refp1 = new SaPointBase();
            bool pt1Exists = false;
            refp1 = SaRtUtils.GetRefPoint()(RefPoint, out pt1Exists);

            ISaPointBase refp2 = new SaPointBase();
            bool pt2Exists = false;
            refp2 = SaRtUtils.GetRefPoint()(TargetPointId, out pt2Exists);

            Vector DeltaVect = new Vector();

            // Example: point 1 at (0, 10) and point 2 at (4, 6) give a delta of (4, -4), halved to
            // (2, -2), so the new point is (2, 8). If either point is missing, the delta stays at
            // zero.
            if (pt1Exists) if (pt2Exists)
                {
                    DeltaVect = refp2.ToPoint() - refp1.ToPoint();
                    DeltaVect = DeltaVect * 0.5;
                }


            // Codes are resolved only when both references exist. RefPoint must be integer text
            // for int.Parse.
            var mycodes = pt1Exists && pt2Exists
                            ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side)
                            : string.Empty;

            var thispt = new SaPointBase();

            thispt.Exists = pt1Exists;
            thispt.GeometryId = GeometryId;
            thispt.Id = int.Parse(PointId);
            thispt.FromPoint(refp1.ToPoint() + DeltaVect);
            thispt.Codes = mycodes;
            thispt.SetGeom(this);

            Points = new ISaPointBase[] { thispt };
            Links = null;
            Shapes = null;

            return true;
        }
    }
}
