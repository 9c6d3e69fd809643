/*
 * Cleans up a string parameter and stores the result in a subassembly variable, as a flow step
 * with a single virtual point. GetGeometry decides whether to run using the same layout-mode and
 * SaS rules as MinMax. It then calls CalcValue, which resolves Value, removes spaces or trims,
 * strips listed characters and optionally forces case. The variable is written only when CalcValue
 * reports success. The base class then supplies the point, which is retyped as a
 * variable-modifying flow point. All yes/no settings are strings read by their first letter,
 * case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

using BelviRen.SaGeometryBase;

using SybeTraUiAttributes.PropertyGrid;

namespace BelviRen.GsaGeometry.Logical
{
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Strings")]
    [GeometryTypeCode(GeometryTypeCodeEnum.NormalizeString)]
    public class NormalizeString : SingleVirtualPointFlowBase
    {
        [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Value", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string Value { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        /// <summary>
        /// Ignored when RemoveAllSpaces is yes, because that branch takes precedence in CalcValue.
        /// </summary>
        [Param("Trim", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string Trim { get; set; }

        [Param("Remove All Spaces", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string RemoveAllSpaces { get; set; }

        [Param("Force case", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ForceCase { get; set; }

        /// <summary>
        /// Consulted only when ForceCase is yes; no means lowercase.
        /// </summary>
        [Param("Uppercase", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string Uppercase { get; set; }

        /// <summary>
        /// Each character of the resolved text is removed on its own, not as a substring; for
        /// example, "-/" removes every dash and every slash.
        /// </summary>
        [Param("Characters To Strip", ParamAttribute.ParamTypeEnum.GenericString, Category = "Logical Properties")]
        public string CharactersToStrip { get; set; }

        /// <summary>
        /// These defaults turn every option on, so a new instance removes all spaces and
        /// uppercases.
        /// </summary>
        public NormalizeString()
        {
            VariableName      = string.Empty;
            Value             = string.Empty;
            ApplyInLayoutMode = "Yes";
            Trim              = "Yes";
            RemoveAllSpaces   = "Yes";
            ForceCase         = "Yes";
            Uppercase         = "Yes";
            CharactersToStrip = string.Empty;
        }

        #region Overrides

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.NormalizeString;
        }


        public override IEnumerable<string> FindErrors()
        {
            List<string> lstMsg = new List<string>();

            IEnumerable<string> EnumeratedErrors = base.FindErrors();

            // Both the target and the source value are required; base messages are appended after
            // these.
            if (VariableName.Trim() == string.Empty)
            {
                lstMsg.Add(Properties.Resources.TargetVariableNameIsNotSpecified);
            }

            if (Value.Trim() == string.Empty)
            {
                lstMsg.Add(Properties.Resources.RequiredValueIsNotSpecified);
            }


            if ((EnumeratedErrors != null) && (EnumeratedErrors.Count() > 0))
            {
                lstMsg.AddRange(EnumeratedErrors);
            }


            return lstMsg;
        }

        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {

            bool blnFoundReferencePointPoint = false;

            ISaPointBase RefPt = SaRtUtils.GetRefPoint()(RefPoint, out blnFoundReferencePointPoint);

            // Outside layout mode the step always runs. In layout mode ApplyInLayoutMode must
            // start with "y", and under an SaS host the reference point must also exist for
            // calculation.
            if ((Mode != SaMode.Layout) ||
              ((ApplyInLayoutMode.ToLower().StartsWith("y")) && 
               ((!SaRtUtils.GetHostIsSaS()()|| 
                (RefPt.ActualExistsForCalcInSaS())))))
            {


                ///Calculate the normalized value
                ///
                if (blnFoundReferencePointPoint)
                {
                    string strNormalized = string.Empty;

                    // A failed calculation leaves the variable untouched; an empty resolved value
                    // counts as success and writes an empty string.
                    if (this.CalcValue(SaRtUtils,out strNormalized))
                    {
                        ///assign the result
                        ///
                        SaRtUtils.SetVariableValue()(VariableName,strNormalized,GetParentSubassembly());
                    }

                }
            }

                
            // The base point is produced whether or not the value was calculated.
            bool blnRes = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);


            if ((Points != null) && (Points.Count() > 0))
            {
                foreach (ISaPointBase P in Points)
                {
                    if (P.IsVirtual)
                    {
                        P.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }

                }

            }

            return blnRes;
        }

        /// <summary>
        /// Returns false only when an exception is thrown, for example by int.Parse on a
        /// non-numeric RefPoint; res is then empty.
        /// </summary>
        private bool CalcValue(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out string res)
        {
            bool blnRes = false;
            res = string.Empty;
            StringBuilder sbResult = null;

            try
            {

                double dblSide = SaRtUtils.GetSide()();

                string strValue = SaRtUtils.GetParamValue()(Value,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide);

                // An empty resolved value skips all processing and is returned as an empty string
                // with success.
                if (strValue != string.Empty)
                {

                    // Only the ordinary space character is removed, so tabs and other whitespace
                    // remain; no Trim is applied in this branch.
                    if (RemoveAllSpaces.ToLower().StartsWith("y"))
                    {
                        sbResult = new StringBuilder(strValue);

                        sbResult.Replace(" ", string.Empty);


                    }
                    else if (Trim.ToLower().StartsWith("y"))
                    {
                        sbResult = new StringBuilder(strValue.Trim());
                    }
                    else
                    {
                        sbResult = new StringBuilder(strValue);
                    }


                    // The strip list is also resolved as a parameter, so it can come from a
                    // variable.
                    string strStrip = SaRtUtils.GetParamValue()(CharactersToStrip,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide);

                    if (strStrip != string.Empty)
                    {
                        char[] lstStrip = strStrip.ToCharArray();
                        foreach (char C in lstStrip)
                            sbResult.Replace(C.ToString(), string.Empty);
                    }

                    // Case is applied after stripping, so stripping is case-sensitive. For
                    // example, " a-b c " with RemoveAllSpaces, strip list "-" and Uppercase gives
                    // "ABC".
                    res = sbResult.ToString();

                    if (ForceCase.ToLower().StartsWith("y"))
                    {
                        if (Uppercase.ToLower().StartsWith("y"))
                        {
                            res = res.ToUpper();
                        }
                        else
                        {
                            res = res.ToLower();
                        }
                    }



                }

                blnRes = true;


            }
            catch (Exception)
            {
                blnRes = false;
                
            }
            finally
            {
                // The builder is emptied and released even when an exception was caught.
                if (sbResult != null)
                {
                    sbResult.Length = 0;
                    sbResult = null;
                }
            }

            return blnRes;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override  string GetNonGeometryLabelText()
        {
            // The label follows CalcValue's precedence, so RemoveAllSpaces wins over Trim; for
            // example, "NormalizeString: x Trim LCase => Var".
            string strRes = String.Format("NormalizeString: {0} {1} {2} => {3}",
                            Value,
                            RemoveAllSpaces.ToLower().StartsWith("y") ? "RemoveAllSpaces" : Trim.ToLower().StartsWith("y") ? "Trim" : "NoTrim",
                            ForceCase.ToLower().StartsWith("y") ? Uppercase.ToLower().StartsWith("y") ? "UCase" : "LCase" : "DefaultCase",
                            VariableName);
                            
            
            return strRes;
        }

        #endregion

    }
}
