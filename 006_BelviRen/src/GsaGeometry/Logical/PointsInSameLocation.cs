/*
 * A condition that is true when two points, looked up by id, lie within a tolerance distance of
 * each other; ConditionalBase consumes the result through EvaluateCondition.
 */
using System;

using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [GeometryTypeCode(GeometryTypeCodeEnum.PointsInSameLocation)]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public class PointsInSameLocation : ConditionalBase
    {
        public PointsInSameLocation() : base()
        {
            Point1 = "-1";
            Point2 = "-1";
            Tolerance = "0.0";
        }

        [Param("Point 1 Id", ParamAttribute.ParamTypeEnum.PointId, Category = "_References")]
        public string Point1 { get; set; }

        [Param("Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, Category = "_References")]
        public string Point2 { get; set; }

        [Param("Tolerance", ParamAttribute.ParamTypeEnum.Distance, Category = "Misc")]
        public string Tolerance { get; set; }


        protected override bool EvaluateCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {

            ISaPointBase Pt1 = SaRtUtils.GetPoint()(Point1);
            ISaPointBase Pt2 = SaRtUtils.GetPoint()(Point2);
            // A point that cannot be found makes the condition false rather than throwing.
            if (Pt1 == null || Pt2 == null) return false;

            double dblTol = 0.0;

            // Tolerance is parsed literally, not resolved as a parameter, and unparsable text
            // falls back to 0, which demands exact coincidence.
            if (!(ConversionUtils.TryParseDouble(this.Tolerance,out dblTol))) dblTol = 0;

            // Uses the straight-line distance between the two points; for example, points 0.003
            // apart horizontally and 0.004 vertically are 0.005 apart, which passes a tolerance of
            // 0.01.
            return (((Pt1.ToPoint()-Pt2.ToPoint()).Length) <= dblTol);

        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.PointsInSameLocation;
        }

        protected override string GetConditionName()
        {
            return string.Format("Pt({0})==Pt({1})",this.Point1,this.Point2);
        }

    }
}
