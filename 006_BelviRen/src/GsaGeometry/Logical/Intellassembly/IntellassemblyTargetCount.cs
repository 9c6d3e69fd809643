/*
 * Counts Intellassembly targets, stores the count in a subassembly variable, and then builds a
 * single virtual flow point marked as a variable-modifying step. At run time the count comes from
 * SaRtUtils using TargetCode and the two Yes/No flags, but only when the reference point is valid.
 * In layout mode, when ApplyInLayoutMode is Yes, the value of LayoutModeValue, resolved as a
 * parameter, is written instead. Any case that matches neither leaves the variable unwritten.
 * FindErrors requires a variable name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Controls;
using System.Windows.Media;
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

namespace BelviRen.GsaGeometry.Logical.Intellassembly
{
    /// <summary>
    /// Intellassembly Target Count
    /// </summary>
    [Serializable()]
    [GeometryTypeCode(GeometryTypeCodeEnum.IntellassemblyTargetCount)]
    [GeometrySubcategory("Intellassembly")]
    [MinimumFeatureSet(FeatureSetEnum.UltimateEdition)]
    public class IntellassemblyTargetCount : SingleVirtualPointFlowBase
    {
        //ctor
        public IntellassemblyTargetCount()
            : base()
        {
            // Yes/No parameters are kept as strings, and any value starting with "y" in any case
            // counts as Yes. By default, layout mode writes 0.
            VariableName = string.Empty;
            TargetCode = string.Empty;
            LayoutModeValue = "0";
            GetAllTargets = "No";
            LookBackward = "No";
            ApplyInLayoutMode = "Yes";
        }

        #region Misc

        //Variable to Store Value in
        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        /// <summary>
        /// Resolved through GetParamValue in layout mode. A result that does not parse as an
        /// integer writes 0.
        /// </summary>
        [Param("Layout Mode Value", ParamAttribute.ParamTypeEnum.IntegerLiteral, Category = "Layout Geometry")]
        public string LayoutModeValue { get; set; }

        [Param("Target Code", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string TargetCode { get; set; }

        [Param("Get All Targets", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string GetAllTargets { get; set; }

        [Param("Look Backward", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string LookBackward { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        #endregion

        //geometry type code
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntellassemblyTargetCount;
        }

        //building geometry
        public override Boolean IsGetGeometryImplemented()
        {
            return true;
        }

        public override Boolean GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Boolean outIsValid = false;
            // Only the validity flag is used; the returned point is discarded.
            SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out outIsValid);

            Boolean goForTargetCalc = true;
            Int32 rVal = 0;

            // Run-time branch: targets are counted only if the reference point resolved. With an
            // invalid reference nothing is written, because the layout branch below cannot match
            // outside layout mode.
            if ((Mode != SaMode.Layout) && (outIsValid != false))
            {
                rVal = SaRtUtils.CountIntellassemblyTargets().Invoke(this.TargetCode, this.GetAllTargets.ToLower().StartsWith("y"), this.LookBackward.ToLower().StartsWith("y"));
            }
            else if ((Mode == SaMode.Layout) && this.ApplyInLayoutMode.ToLower().StartsWith("y"))
            {
                Int32 iVal = 0;
                rVal = 0;

                // Int32.Parse(RefPoint) throws if RefPoint is not numeric. For example, a
                // LayoutModeValue that resolves to "3" writes 3, while "abc" writes 0.
                if (Int32.TryParse(SaRtUtils.GetParamValue().Invoke(this.LayoutModeValue, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaRtUtils.GetSide().Invoke()), out iVal))
                {
                    rVal = iVal;
                }
            }
            else
            {
                goForTargetCalc = false;
            }

            if (goForTargetCalc)
            {
                // Written only when one of the first two branches ran.
                SaRtUtils.SetVariableValue().Invoke(VariableName, rVal, GetParentSubassembly());
            }

            // Base geometry is built in every mode, whether or not the variable was set.
            Boolean retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if ((Points != null) && (Points.Count() > 0))
            {
                foreach (ISaPointBase point in Points)
                {
                    // Virtual points get the modify-variable type, so the flow shows this step as
                    // a variable update.
                    if (point.IsVirtual)
                    {
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }

            return retVal;
        }

        //errors
        public override IEnumerable<string> FindErrors()
        {
            List<string> errors = new List<string>();
            IEnumerable<string> bErrors = base.FindErrors();

            // The blank-name error comes before any errors from the base.
            if (VariableName.Trim() == string.Empty) { errors.Add(Properties.Resources.TargetVariableNameIsNotSpecified); }

            if ((bErrors != null) && (bErrors.Count() > 0)) { errors.AddRange(bErrors); }

            return errors;
        }

        //label text
        public override Boolean UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Fixed label; the format string has no placeholders, so the empty argument array is
            // unused.
            return string.Format("IntellassemblyTargetCount", new object[] { });
        }
    }
}
