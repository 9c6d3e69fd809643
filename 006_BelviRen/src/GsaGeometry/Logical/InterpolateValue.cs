/*
 * Linearly interpolates a value from a table of X,Y pairs, stores the result in a named
 * subassembly variable, and then builds a single virtual flow point marked as a variable-modifying
 * step. GetGeometry resolves the table and the known value through GetParamValue, and
 * GetAndSortTable parses the table into an ordered dictionary. The pair of keys that brackets the
 * known value gives the result. KnownValueIsX chooses which column is the lookup key and also
 * drives the label text. When no bracketing pair exists, the variable is left unchanged.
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
using System.Windows.Input;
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
    /// InterpolateValue
    /// </summary>
    [Serializable()]
    [GeometryTypeCode(GeometryTypeCodeEnum.InterpolateValue)]
    [GeometrySubcategory("Calculations")]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class InterpolateValue : SingleVirtualPointFlowBase
    {
        /// <summary>
        /// Parsed as pairs separated by "|", each written as "x,y", e.g. "0,0|10,100".
        /// </summary>
        [Param("{X,Y}Pairs", ParamAttribute.ParamTypeEnum.XYPairArray, Category = "Misc")]
        public string XYPairs { get; set; }

        [Param("Known Value", ParamAttribute.ParamTypeEnum.AllDoubleAndSuper, Category = "Misc")]
        public string KnownValue { get; set; }

        //Variable to Store Value in
        [Param("Result Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ResultVariableName { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        public InterpolateValue()
        {
            XYPairs = string.Empty;
            KnownValue = string.Empty;
            ResultVariableName = string.Empty;
            ApplyInLayoutMode = "Yes";
        }

        /// <summary>
        /// Returning false makes GetAndSortTable key the table on Y and map it to X, and swaps x
        /// and y in the label.
        /// </summary>
        protected virtual Boolean KnownValueIsX()
        {
            return true;
        }

        //building geometry
        public override Boolean IsGetGeometryImplemented()
        {
            return true;
        }

        //errors
        public override IEnumerable<string> FindErrors()
        {
            List<string> errors = new List<string>();
            IEnumerable<string> bErrors = base.FindErrors();

            if (XYPairs.Trim() == string.Empty) { errors.Add(Properties.Resources.XYPairsIsNotSpecified); }
            if (KnownValue.Trim() == string.Empty) { errors.Add(Properties.Resources.KnownValueIsNotSpecified); }
            if (ResultVariableName.Trim() == string.Empty) { errors.Add(Properties.Resources.ResultVariableNameIsNotSpecified); }

            if ((bErrors != null) && (bErrors.Count() > 0)) { errors.AddRange(bErrors); }

            return errors;
        }

        protected virtual Dictionary<double, double> GetAndSortTable(string rawTableString)
        {
            Dictionary<double, double> retTable = new Dictionary<double, double>();
            // Entries that do not split into exactly two parts, or whose parts fail to parse, are
            // skipped. A repeated key keeps its first position but takes the later value.
            string[] pairs = rawTableString.Split("|".ToCharArray());
            retTable = new Dictionary<double, double>();

            // ct1Ind picks the key column and ct2Ind the value column.
            int ct1Ind = KnownValueIsX() ? 0 : 1;
            int ct2Ind = KnownValueIsX() ? 1 : 0;

            foreach (string pair in pairs)
            {
                string[] pairDat = pair.Split(",".ToCharArray());

                if (pairDat.Count() == 2)
                {
                    double ct1 = double.NaN;
                    double ct2 = double.NaN;

                    if (ConversionUtils.TryParseDouble(pairDat[ct1Ind], out ct1) && ConversionUtils.TryParseDouble(pairDat[ct2Ind], out ct2))
                    {
                        retTable[ct1] = ct2;
                    }
                }
            }

            // The table is reversed only when its first key is greater than its last, so ascending
            // or descending input ends up ascending; keys in mixed order are kept as given. For
            // example, "10,100|0,0" becomes 0→0, 10→100.
            if ((retTable.Count > 1) && (retTable.Keys.First() > retTable.Keys.Last()))
            {
                retTable = retTable.Reverse().ToDictionary(kv => kv.Key, kv => kv.Value);
            }

            return retTable;
        }

        public override Boolean GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Boolean outIsValid = false;
            ISaPointBase rBasePoint = SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out outIsValid);

            // The outputs are cleared first; the base call below assigns them on every path.
            Points = null;
            Links = null;
            Shapes = null;

            // Outside layout mode the calculation always runs. In layout mode it needs
            // ApplyInLayoutMode to be Yes and, when the host is SaS, a reference point that exists
            // for calculation there.
            if ((Mode != SaMode.Layout) || (ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS().Invoke() || rBasePoint.ActualExistsForCalcInSaS())))
            {
                if (outIsValid && (XYPairs.Trim() != string.Empty) && (KnownValue.Trim() != string.Empty) && (ResultVariableName.Trim() != string.Empty))
                {
                    double side = SaRtUtils.GetSide().Invoke();
                    // The table string goes through GetParamValue at the reference point and side,
                    // and a blank result skips the calculation.
                    string tableString = SaRtUtils.GetParamValue().Invoke(this.XYPairs, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(RefPoint), side);

                    if (tableString.Trim() != string.Empty)
                    {
                        double targKnownVal = double.NaN;
                        double rawKnownVal = double.NaN;

                        // A known value that parses to NaN is rejected.
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(KnownValue, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(RefPoint), side), out rawKnownVal) && !Double.IsNaN(rawKnownVal))
                        {
                            targKnownVal = rawKnownVal;

                            Dictionary<double, double> table = GetAndSortTable(tableString);

                            int tabEntryCnt = 0;
                            int lowerIdx = -1;
                            Boolean lastOne = false;

                            //loop thru table
                            foreach (double key in table.Keys)
                            {
                                // Keys are walked in table order. lowerIdx ends on the last key
                                // not greater than the target, and tabEntryCnt ends on the first
                                // key above it. lastOne is true only when a key above the target
                                // is found after at least one key at or below it.
                                if (table.Keys.ElementAt(tabEntryCnt) > targKnownVal)
                                {
                                    //got there because:
                                    //1. 2+ pair
                                    //2. index >= 1
                                    lastOne = (tabEntryCnt > 0);
                                    break;
                                }

                                lowerIdx = tabEntryCnt;
                                ++tabEntryCnt;
                            }

                            // There is no extrapolation: a target below the first key, at or above
                            // the last key, or a table of fewer than two pairs leaves the variable
                            // unchanged. With keys 0 and 10, a target of 10 writes nothing, while
                            // 0 writes the first Y.
                            if (lastOne)
                            {
                                //since we got there with the a valid index,
                                //all subsequent variables will be valid features of the table
                                double x1 = table.Keys.ElementAt(lowerIdx);
                                double x2 = table.Keys.ElementAt(tabEntryCnt);
                                double y1 = table[x1];
                                double y2 = table[x2];

                                //linear interpolation
                                //y = y1 + (x - x1) / (x2 - x1) * (y2 - y1)
                                double rslt = y1 + (targKnownVal - x1) / (x2 - x1) * (y2 - y1);
                                SaRtUtils.SetVariableValue().Invoke(ResultVariableName, rslt, GetParentSubassembly());
                            }
                        }
                    }
                }
            }

            // Base geometry is built whether or not a value was written.
            Boolean retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if ((Points != null) && (Points.Count() > 0))
            {
                foreach (ISaPointBase point in Points)
                {
                    if (point.IsVirtual)
                    {
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }

            return retVal;
        }

        protected virtual string GetMyLabelText()
        {
            string x = KnownValueIsX() ? "x" : "y";
            string y = KnownValueIsX() ? "y" : "x";

            // Doubled braces print literal braces, so with KnownValueIsX true this gives
            // "InterpolateValue({x,y}:x=>y)".
            return string.Format("InterpolateValue({{{0},{1}}}:{0}=>{1})", x, y);
        }

        //label text
        public override string GetNonGeometryLabelText()
        {
            return GetMyLabelText();
        }

        public override Boolean UseGetLabelText()
        {
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.InterpolateValue;
        }
    }
}
