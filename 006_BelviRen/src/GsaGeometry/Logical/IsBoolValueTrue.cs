/*
 * Provides a conditional flow step whose outcome is the truth of a Boolean parameter, resolved
 * through GetParamValue and parsed by SaRtUtils. CheckConditionInLayoutMode reports whether
 * ApplyInLayoutMode is Yes, which is off by default. FindErrors and GetConditionName both flag an
 * empty BoolValue.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Markup.Primitives;
using System.Windows.Forms;
using System.Windows.Media.Media3D;
using System.Windows.Media.Animation;
using System.Windows.Ink;

//SaGraphicsExchange
using BelviRen;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry.Logical;
using BelviRen.Enumerations;
using BelviRen.Dialogs;

//AppUtils
using SybeTraAppUtils;
using SybeTraAppUtils.Runtime;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Reflection;

//UiAttributes
using SybeTraUiAttributes;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// IsBoolValueTrue
    /// </summary>
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IsBoolValueTrue)]
    public class IsBoolValueTrue : ConditionalBase
    {
        [Param("Bool Value", ParamAttribute.ParamTypeEnum.AnyBool, Category = "Logical Properties")]
        public string BoolValue { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        public IsBoolValueTrue()
        {
            BoolValue = string.Empty;
            ApplyInLayoutMode = "No";
        }

        protected override Boolean EvaluateCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // The first of this step's point IDs is the reference point index used to resolve
            // BoolValue, and Int32.Parse throws if it is not numeric. ParseBool is given null as
            // its second argument.
            return SaRtUtils.ParseBool().Invoke(SaRtUtils.GetParamValue().Invoke(BoolValue, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.GetMyPointIds().First()), SaRtUtils.GetSide().Invoke()), null);
        }

        protected override Boolean CheckConditionInLayoutMode()
        {
            // Any value starting with "y", in any case, counts as Yes.
            return ApplyInLayoutMode.ToLower().StartsWith("y");
        }

        //geometry type code
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IsBoolValueTrue;
        }

        //condition label
        protected override string GetConditionName()
        {
            // An empty value shows in the label as "Bool Value 'Unspecified!' Is True?".
            return string.Format("Bool Value '{0}' Is True?", BoolValue.Trim() == string.Empty ? "Unspecified!" : BoolValue);
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> errors = new List<string>();
            IEnumerable<string> bErrors = base.FindErrors();

            // The blank-value error comes before any errors from the base.
            if (BoolValue.Trim() == string.Empty) { errors.Add(Properties.Resources.BooleanValusIsNotSpecified); }

            if ((bErrors != null) && (bErrors.Count() > 0)) { errors.AddRange(bErrors); }

            return errors;
        }
    }
}
