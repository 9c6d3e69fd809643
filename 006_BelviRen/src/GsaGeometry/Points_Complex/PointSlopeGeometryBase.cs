/*
 * Abstract base for point components defined by a slope, adding Slope and Superelevation
 * parameters to PointGeometryBase. The constructor sets a fixed slope of 0.05 and leaves
 * superelevation unused. SetDefaultValues, from IRequiresSetDefaultValuesInEditor, replaces the
 * slope with the configured default setting. FindErrors requires a non-blank slope unless a
 * subclass overrides AllowEmptySlopeField to return true.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometrySubcategory("Slope")]
    public abstract class PointSlopeGeometryBase : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        public PointSlopeGeometryBase()
            : base()
        {
            Slope = "0.05";
            // Superelevation is stored as the name text of the enum member.
            Superelevation = SuperelevationTypeEnum.DoNotUse.ToString();
        }

        #region IRequiresSetDefaultValuesInEditor Members
        public virtual void SetDefaultValues()
        {
            // Only the slope is reset; Superelevation keeps whatever value it had.
            Slope = Settings.Default.DefaultSlope.ToString();
        }
        #endregion

        [Param("Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string Slope { get; set; }

        [Param("Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, false, Category = "Geometry")]
        public virtual string Superelevation { get; set; }

        protected virtual bool AllowEmptySlopeField()
        {
            return false;
        }
        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();
            var baseErrors = base.FindErrors();
            // A slope of only whitespace counts as empty, and this error is listed before any
            // errors from the base class.
            if (!AllowEmptySlopeField() && (Slope.Trim() == string.Empty))
            {
                errors.Add(Resources.RequiredSlopeNotSpecified);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }
            return errors;
        }
    }
}
