/*
 * Defines a conditional geometry whose branch depends on whether a referenced point exists at run
 * time. EvaluateCondition looks up TargetPointId through the runtime utilities and hands a true or
 * false answer to the base conditional. OffsetPointIds renumbers the true and false branch point
 * ids that the base class holds.
 */
using System;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.PointExists)]
    public class PointExists : ConditionalBase
    {
        /// <summary>
        /// TargetPointId starts as "-1" until another id is assigned.
        /// </summary>
        public PointExists()
        {
            this.TargetPointId = "-1";
        }

        #region Public Params

        [Param("Target Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string TargetPointId { get; set; }


        #endregion

        #region Public Methods

        public override int NumPoints()
        {
            return 2;
        }

        /// <summary>
        /// Only the inherited branch ids are shifted. Each one moves by Offset when it parses as an
        /// integer and is at least StartAt, so with Offset 3 and StartAt 5 an id of "7" becomes
        /// "10" while "4" stays.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int OldValue = -1;

            if ((int.TryParse(this.TrueConditionPointId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.TrueConditionPointId = OldValue.ToString();
            }

            if ((int.TryParse(this.FalseConditionPointId, out OldValue)) && (OldValue >= StartAt))
            {
                OldValue += Offset;
                this.FalseConditionPointId = OldValue.ToString();
            }
        }

        #endregion

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.PointExists;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override bool EvaluateCondition(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            ISaPointBase TgtPnt = SaRtUtils.GetPoint()(this.TargetPointId);
            // A point that cannot be found and a point whose Exists flag is false both give false.
            return (TgtPnt != null ? TgtPnt.Exists : false);
        }

        protected override string GetConditionName()
        {
            return string.Format("Pnt({0}) Exists?", this.TargetPointId);
        }
    }
}
