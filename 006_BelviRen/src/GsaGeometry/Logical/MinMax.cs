/*
 * Computes the minimum and maximum of up to four numeric parameters and writes them into
 * subassembly variables, as a flow step with a single virtual point. GetGeometry first decides
 * whether the step should run. It then resolves each non-blank value through the runtime
 * utilities, keeps those that parse as doubles, and sets the min and max targets. Whatever the
 * outcome, it then calls the base class for the point and retypes its virtual points as
 * variable-modifying flow points. FindErrors and GetNonGeometryLabelText read the same six string
 * properties, so the constructor seeds them with empty strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using fastJSON;

using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

using BelviRen.SaGeometryBase;

using SybeTraUiAttributes.PropertyGrid;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Flow element whose inputs are all strings resolved at run time, not numbers stored directly.
    /// </summary>
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometrySubcategory("Calculations")]
    [GeometryTypeCode(GeometryTypeCodeEnum.MinMax)]
    public class MinMax : SingleVirtualPointFlowBase
    {
        public MinMax()
        {
            // Other members of this class trim or compare these properties without null checks, so
            // they rely on these empty-string defaults.
            MaxValueVariableName      = string.Empty;
            MinValueVariableName      = string.Empty;
            Value0                    = string.Empty;
            Value1                    = string.Empty;
            Value2                    = string.Empty;
            Value3                    = string.Empty;
            // "Yes" lets the calculation run in layout mode; GetGeometry treats any value starting
            // with "y" or "Y" as yes.
            ApplyInLayoutMode         = "Yes";
        }

        /// <summary>
        /// Either target may be left blank, but FindErrors requires at least one of the two.
        /// </summary>
        [Param("Max Value Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string MaxValueVariableName { get; set; }

        [Param("Min Value Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string MinValueVariableName { get; set; }

        /// <summary>
        /// Each slot holds a literal or expression that is passed to GetParamValue; blank slots are
        /// skipped, so any subset of the four can be used.
        /// </summary>
        [Param("Value 0", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Value0 { get; set; }
        
        [Param("Value 1", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Value1 { get; set; }
        
        [Param("Value 2", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Value2 { get; set; }
        
        [Param("Value 3", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Logical Properties")]
        public string Value3 { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        #region Overrides

        public override IEnumerable<string> FindErrors()
        {
            // This step's own messages come first, and the base class messages are appended after
            // them.
            List<string> lstMsg = new List<string>();

            IEnumerable<string> EnumeratedErrors = base.FindErrors();

            // At least one target name is needed, or the computed values would have nowhere to go.
            if ((MinValueVariableName.Trim() == string.Empty) &&
                (MaxValueVariableName.Trim() == string.Empty))
            {
                lstMsg.Add(Properties.Resources.EitherMinOrMaxTargetVariableIsRequired);

            }

            // An error is raised only when all four slots are blank; a filled slot that later
            // fails to parse is not caught here and is only skipped at run time.
            if ((Value0.Trim() == string.Empty) &&
                (Value1.Trim() == string.Empty) &&
                (Value2.Trim() == string.Empty) &&
                (Value3.Trim() == string.Empty))
            {
                lstMsg.Add(Properties.Resources.NoValidValuesAreSpecified);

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

            ISaPointBase RefPt  = SaRtUtils.GetRefPoint()(RefPoint,out blnFoundReferencePointPoint);

            // Outside layout mode the calculation always runs. In layout mode it needs
            // ApplyInLayoutMode set to yes, and under an SaS host the reference point must also
            // exist for calculation. Because of short-circuiting, RefPt is only queried in that
            // last case.
            if ((Mode != SaMode.Layout) ||
               ((ApplyInLayoutMode.ToLower().StartsWith("y")) &&
                ((!SaRtUtils.GetHostIsSaS()()) || 
                 (RefPt.ActualExistsForCalcInSaS()))))
            {

                // If the reference point is not found, no variables are written, but the base
                // geometry below is still produced.
                if (blnFoundReferencePointPoint)
                {

                    // NaN marks "no value seen yet" for both running extremes.
                    double dblMinVal = double.NaN;
                    double dblMaxVal = double.NaN;

                    double dblValue = double.NaN;

                    List<double> lstVal = new List<double>();

                    if (Value0.Trim() != string.Empty)
                    {
                        // The resolved text is parsed, and a value that does not parse is dropped
                        // without failing the whole calculation; the same pattern repeats for each
                        // slot.
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Value0,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),SaRtUtils.GetSide()()),out dblValue))
                        {
                            lstVal.Add(dblValue);
                        }
                    }

                    if (Value1.Trim() != string.Empty)
                    {
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Value1,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),SaRtUtils.GetSide()()),out dblValue))
                        {
                            lstVal.Add(dblValue);
                        }
                    }

                    if (Value2.Trim() != string.Empty)
                    {
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Value2,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),SaRtUtils.GetSide()()),out dblValue))
                        {
                            lstVal.Add(dblValue);
                        }
                    }

                    if (Value3.Trim() != string.Empty)
                    {
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Value3,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),SaRtUtils.GetSide()()),out dblValue))
                        {
                            lstVal.Add(dblValue);
                        }
                    }

                    if (lstVal.Count > 0)
                    {                       
                        // A single pass updates both extremes; for example, 3, -1 and 7 give a min
                        // of -1 and a max of 7, and a lone value becomes both.
                        foreach (double X in lstVal)
                        {
                            if ((double.IsNaN(dblMinVal)) ||
                                (X < dblMinVal))
                            {
                                dblMinVal = X;
                            }
                            if ((double.IsNaN(dblMaxVal)) ||
                                (X > dblMaxVal))
                            {
                                dblMaxVal = X;
                            }
                        }

                        // The NaN checks keep an unset extreme from being written; when no slot
                        // parsed, neither variable is touched.
                        if (!(double.IsNaN(dblMinVal)))
                        {
                            SaRtUtils.SetVariableValue()(MinValueVariableName,dblMinVal,GetParentSubassembly());
                        }

                        if (!(double.IsNaN(dblMaxVal)))
                        {
                            SaRtUtils.SetVariableValue()(MaxValueVariableName,dblMaxVal,GetParentSubassembly());
                        }

                    }

                }
            }

            // The base class builds the single virtual point whether or not the calculation ran.
            bool blnRes = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if ((Points != null) && (Points.Count() > 0))
            {
                foreach (ISaPointBase P in Points)
                {
                    // Only virtual points are retyped, so they show as variable-modifying flow
                    // steps; non-virtual points keep their type.
                    if (P.IsVirtual)
                    {
                        P.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                        
                }

            }

            return blnRes;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }


        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MinMax;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
           

            // Braces are passed as arguments rather than written in the format string, where they
            // would need escaping. A comma is added only before an item that has a non-blank item
            // ahead of it. For example, Value1 "A", Value3 "B" and min target "lo", with
            // everything else blank, give "MinMax: {A, B} => {lo}".
            string strRes =
             String.Format("MinMax: {0}{1}{2}{3}{4}{5} => {6}{7}{8}{9}",  
                        "{",                 
                        Value0.Trim() == string.Empty  ? string.Empty : string.Format("{0}",Value0),
                        Value1.Trim() == string.Empty  ? string.Empty : Value0.Trim() == string.Empty ? string.Format("{0}",Value1) :   string.Format(", {0}",Value1),
                        Value2.Trim() == string.Empty  ? string.Empty : Value0.Trim() == string.Empty && Value1.Trim() == string.Empty  ? string.Format("{0}",Value2) :   string.Format(", {0}",Value2),
                        Value3.Trim() == string.Empty  ? string.Empty : Value0.Trim() == string.Empty && Value1.Trim() == string.Empty && Value2.Trim() == string.Empty  ? string.Format("{0}",Value3) :   string.Format(", {0}",Value3), 
                        "}",
                        "{",
                        MinValueVariableName.Trim() == string.Empty ? string.Empty : string.Format("{0}",MinValueVariableName),
                        MaxValueVariableName.Trim() == string.Empty ? string.Empty : MinValueVariableName.Trim() == string.Empty  ? string.Format("{0}",MaxValueVariableName) :   string.Format(", {0}",MaxValueVariableName),
                        "}");


            return strRes;
        }

        #endregion

    }
}
