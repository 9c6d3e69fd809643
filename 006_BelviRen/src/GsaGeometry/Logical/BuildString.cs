/*
 * Fills a text template with up to ten argument values and stores the resulting string in a named
 * variable, a named parameter, or both. GetGeometry checks the mode, the reference point and
 * ApplyInLayoutMode. It resolves the template and each argument through GetParamValue and replaces
 * the placeholders {0} to {9} in order. The base flow point is then returned with its virtual
 * points marked as parameter-modifying. FindErrors, the label text and the modified-name lists all
 * read the same two target names.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.GsaGeometry.Logical
{
    #region BuildString

    [Serializable]
    [GeometrySubcategory("Strings")]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.BuildString)]
    public class BuildString : SingleVirtualPointFlowBase
    {
        /// <summary>
        /// Every text property starts empty rather than null, which the Trim calls in FindErrors,
        /// GetNonGeometryLabelText and the modified-name lists rely on.
        /// </summary>
        public BuildString()
        {
            this.VariableName = string.Empty;
            this.ParameterName = string.Empty;
            this.Arg0 = string.Empty;
            this.Arg1 = string.Empty;
            this.Arg2 = string.Empty;
            this.Arg3 = string.Empty;
            this.Arg4 = string.Empty;
            this.Arg5 = string.Empty;
            this.Arg6 = string.Empty;
            this.Arg7 = string.Empty;
            this.Arg8 = string.Empty;
            this.Arg9 = string.Empty;
            this.ApplyInLayoutMode = "Yes";
            this.Template = string.Empty;
        }

        [Param("Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ParameterName { get; set; }

        /// <summary>
        /// Placeholders are the literal tokens {0} through {9}; any other brace text is left
        /// unchanged.
        /// </summary>
        [Param("Template", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string Template
        {
            get;
            set;
        }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode
        {
            get;
            set;
        }

        /// <summary>
        /// Each argument is resolved at run time and replaces the placeholder with its index; an
        /// argument no placeholder refers to has no effect on the result.
        /// </summary>
        [Param("Argument 0", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg0
        {
            get;
            set;
        }

        [Param("Argument 1", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg1
        {
            get;
            set;
        }

        [Param("Argument 2", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg2
        {
            get;
            set;
        }

        [Param("Argument 3", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg3
        {
            get;
            set;
        }

        [Param("Argument 4", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg4
        {
            get;
            set;
        }

        [Param("Argument 5", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg5
        {
            get;
            set;
        }

        [Param("Argument 6", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg6
        {
            get;
            set;
        }

        [Param("Argument 7", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg7
        {
            get;
            set;
        }

        [Param("Argument 8", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg8
        {
            get;
            set;
        }

        [Param("Argument 9", ParamAttribute.ParamTypeEnum.Any, Category = "Logical Properties")]
        public string Arg9
        {
            get;
            set;
        }

        #region Public Methods

        protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.BuildString;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(BelviRen.Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            double side = SaRtUtils.GetSide()();
            bool refPointExists = false;
            var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);

            // && binds before ||. Outside layout mode it runs whenever the reference point exists.
            // In layout mode, ApplyInLayoutMode must start with "y", and either the host is not
            // SaS or the point actually exists for calculation in SaS.
            if (Mode != Enumerations.SaMode.Layout || this.ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || refPoint.ActualExistsForCalcInSaS()))
            {
                if (refPointExists)
                {
                    Subassembly sa = this.GetParentSubassembly();
                    // RefPoint must hold an integer, since every lookup here passes it through
                    // Int32.Parse.
                    string str = SaRtUtils.GetParamValue()(this.Template, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side);

                    List<string> args = new List<string>();
                    args.Add(SaRtUtils.GetParamValue()(this.Arg0, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg1, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg2, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg3, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg4, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg5, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg6, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg7, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg8, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));
                    args.Add(SaRtUtils.GetParamValue()(this.Arg9, sa, SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side));

                    string frmtStr = str;

                    // Placeholders are replaced one index at a time, so "Lane {0} of {1}" with "2"
                    // and "4" gives "Lane 2 of 4". Because replacement is sequential, a {1} inside
                    // the value of Arg0 is itself replaced by Arg1. Tokens such as {0:F2} or {10}
                    // are not touched, and unlike string.Format, stray braces cause no exception.
                    for (int a = 0; a < args.Count; a++)
                    {
                        frmtStr = frmtStr.Replace(string.Format("{{{0}}}", a), args[a]);
                    }
                     
                    // Each target is written only when its name is non-blank; with both names set,
                    // the same string goes to both.
                    if (!string.IsNullOrWhiteSpace(this.VariableName))
                    {
                        SaRtUtils.SetVariableValue()(this.VariableName, frmtStr, sa);
                    }

                    if (!string.IsNullOrWhiteSpace(this.ParameterName))
                    {
                        SaRtUtils.SetParamValue()(this.ParameterName, frmtStr, sa);
                    }
                }
            }
 
            bool result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            // Only the base method's virtual points are retyped; other points keep their type.
            if (Points != null && Points.Count() > 0)
            {
                foreach (var pt in Points)
                {
                    if (pt.IsVirtual)
                    {
                        pt.PointType = SaGeometryBase.PointTypeEnum.Flow_ModifyParameter;
                    }
                }
            }

            return result;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Joins the targets as "Var | Param", showing just one when the other is blank, e.g.
            // "BuildString: => Width | WidthParam".
            string targ = this.VariableName.Trim();

            if (!string.IsNullOrWhiteSpace(this.ParameterName))
            {
                if (!string.IsNullOrWhiteSpace(targ))
                {
                    targ += " | ";
                }

                targ += this.ParameterName.Trim();
            }

            return string.Format("BuildString: => {0}", targ);
        }

        #endregion

        /// <summary>
        /// A blank name reports no modified variable; the name must not be null because it is
        /// trimmed.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(this.VariableName.Trim()))
            {
                return new string[] { this.VariableName };
            }

            return new string[0];
        }

        /// <summary>
        /// This mirrors the variable list: a parameter is reported only when ParameterName is
        /// non-blank after trimming.
        /// </summary>
        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            if (!string.IsNullOrEmpty(this.ParameterName.Trim()))
            {
                return new string[] { this.ParameterName };
            }

            return new string[0];
        }

        /// <summary>
        /// This method's own errors are listed first and base errors are appended after them. The
        /// three checks cover no target name, an empty template and all ten arguments blank, so a
        /// template that uses no arguments still counts as an error.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> errors = new List<string>();

            var baseErrors = base.FindErrors();

            if (this.VariableName.Trim() == "" && this.ParameterName.Trim() == "")
            {
                errors.Add(Properties.Resources.RequiredVariableNameNotSpecified);
            }

            if (this.Template.Trim() == "")
            {
                errors.Add(Properties.Resources.NewValueIsNotSpecified);
            }

            if (string.IsNullOrWhiteSpace(this.Arg0) &&
                string.IsNullOrWhiteSpace(this.Arg1) &&
                string.IsNullOrWhiteSpace(this.Arg2) &&
                string.IsNullOrWhiteSpace(this.Arg3) &&
                string.IsNullOrWhiteSpace(this.Arg4) &&
                string.IsNullOrWhiteSpace(this.Arg5) &&
                string.IsNullOrWhiteSpace(this.Arg6) &&
                string.IsNullOrWhiteSpace(this.Arg7) &&
                string.IsNullOrWhiteSpace(this.Arg8) &&
                string.IsNullOrWhiteSpace(this.Arg9))
            {
                errors.Add(Properties.Resources.RequiredValuesNotSpecified);
            }

            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }

            return errors;
        }
    }

    #endregion
}
