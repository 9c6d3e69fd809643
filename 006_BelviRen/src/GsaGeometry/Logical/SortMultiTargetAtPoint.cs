/*
 * Reorders, in place, the runtime values of a multi-target parameter by a numeric sort value read
 * for each target index. GetGeometry first lets the base class build its virtual point. Then,
 * outside Construction mode and only when the reference point exists and a parameter is named, it
 * reads a sort key for each index through GetValueForSort. It sorts the entries that have a number
 * and writes them back from index 0, with the unsortable entries appended in their original order.
 * FindErrors requires the parameter name, and the label shows the parameter plus ++ or -- for the
 * sort direction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Windows;
using BelviRen.Properties;
using BelviRen.Parameters;
using BelviRen.Geometry.Extensions;
using BelviRen.Enumerations;
using MoreLinq;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometrySubcategory("MultiTarget")]
    [MinimumFeatureSetAttribute(BelviRen.Enumerations.FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.SortMultiTargetAtPoint)]
    public class SortMultiTargetAtPoint : SingleVirtualPointFlowBase
    {
        public SortMultiTargetAtPoint()
            : base()
        {
            // Stored as text; GetGeometry sorts increasing only when the value starts with "y" in
            // any letter case, and sorts decreasing for any other value.
            SortIncreasing = "Yes";
            MultiTargetParameter = string.Empty;
        }

        [Param("Sort Increasing", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string SortIncreasing { get; set; }

        [Param("MultiTarget Parameter", ParamAttribute.ParamTypeEnum.AnyMultiTarget)]
        public string MultiTargetParameter { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.SortMultiTargetAtPoint;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry
        (
            BelviRen.Enumerations.SaMode Mode,
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points,
            out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links,
            out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes
        )
        {
            // The base geometry is built before, and apart from, the reordering, so the returned
            // flag and points come from the base class alone.
            bool rtn = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            bool exists = false;
            SaRtUtils.GetRefPoint()(RefPoint, out exists);

            // only execute outside construction mode

            if (Mode != BelviRen.Enumerations.SaMode.Construction)
            {
                if (exists && MultiTargetParameter.Trim() != string.Empty)
                {
                    List<KeyValuePair<double, object>> invalidList = new List<KeyValuePair<double, object>>();
                    List<KeyValuePair<double, object>> validList = new List<KeyValuePair<double, object>>();

                    // Trim \\XP if it exists on the target parameter
                    string sanTargetParameter = MultiTargetParameter.Replace(@"\\XP", string.Empty);

                    // This fetches the multitarget parameter from the subassembly
                    IMultiTargetParameter mt = GetParentSubassembly().ExternalParameters.GetParameter(sanTargetParameter) as IMultiTargetParameter;
                    // If the name does not resolve to an IMultiTargetParameter, nothing is
                    // reordered. The stripped name is used only for this lookup; GetValueForSort
                    // still builds its indexed reference from the unstripped MultiTargetParameter.
                    if (mt != null)
                    {
                        //We need to represent the parameter as Key-Value pairs where the Key contains the sort value and the
                        //value contains the runtime value of the target at that index.
                        for (int i = 0; i < mt.MaxTargets; i++)
                        {
                            //Fetch the sort value
                            double value = GetValueForSort(i, SaRtUtils);

                            //Fetch the runtime value
                            object keyv = mt.GetRuntimeValueAtIndex(i);

                            //set the sort value of null runtime values to NaN.
                            if (keyv == null) { value = double.NaN; }

                            // A target whose runtime value is null, or whose sort value is NaN,
                            // goes to invalidList, and each list keeps index order. E.g. sort
                            // values 3, NaN, 1 for targets A, B, C give validList (3,A),(1,C) and
                            // invalidList (NaN,B).
                            if (double.IsNaN(value))
                            {
                                invalidList.Add(new KeyValuePair<double, object>(value, keyv));
                            }
                            else
                            {
                                validList.Add(new KeyValuePair<double, object>(value, keyv));
                            }
                        }

                        //Declare the resultant list
                        IEnumerable<KeyValuePair<double, object>> resultantList = null;
                        // With no numeric keys at all, resultantList stays null and the parameter
                        // is left untouched.
                        if (validList.Count > 0)
                        {
                            //Perform the sorting.
                            if (SortIncreasing.ToLower().StartsWith("y"))
                            {
                                // OrderBy and OrderByDescending are stable, so equal keys keep
                                // their original index order. In the example, increasing order
                                // gives C then A, and decreasing gives A then C.
                                resultantList = validList.OrderBy(kvp => kvp.Key);
                            }
                            else
                            {
                                resultantList = validList.OrderByDescending(kvp => kvp.Key);
                            }
                        }

                        //Copy the values back, if the list is valid
                        if (resultantList != null)
                        {
                            invalidList = (invalidList == null) ? new List<KeyValuePair<double, object>>() : invalidList;

                            int i = 0;

                            // Sorted values come first, then invalid ones. The two lists together
                            // hold exactly MaxTargets entries, so every index from 0 to
                            // MaxTargets-1 is overwritten once. The example writes C, A, B when
                            // increasing.
                            foreach (var valObj in (resultantList.Select(kvp => kvp.Value)).Concat(invalidList.Select(kvp => kvp.Value)))
                            {
                                mt.SetRuntimeValueAtIndex(i, valObj);
                                i++;
                            }
                        }
                    }
                }
            }
            return rtn;
        }

        /// <summary>
        /// Appends an index such as [2] to the parameter name, resolves that reference at the
        /// reference point and current side, and returns its numeric value, starting the parse from
        /// NaN.
        /// </summary>
        private double GetValueForSort(int n, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            string str = MultiTargetParameter + string.Format("[{0}]", n.ToString());
            string parameter_value = SaRtUtils.GetParamValue()(str, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            double d = double.NaN;
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(parameter_value, out d);
            return d;
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> rtn_errors = new List<string>();
            IEnumerable<string> base_errors = base.FindErrors();
            // Base errors are listed first here, followed by the missing-parameter message for a
            // blank or whitespace-only name.
            if ((base_errors != null) && (base_errors.Count() > 0))
            {
                rtn_errors.AddRange(base_errors);
            }
            if (MultiTargetParameter.Trim() == string.Empty)
            {
                rtn_errors.Add(BelviRen.Properties.Resources.RequiredMultiTargetParameterNotSpecified);
            }
            return rtn_errors;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }
        public override string GetNonGeometryLabelText()
        {
            // The direction marker is -- only when SortIncreasing starts with "n" in any letter
            // case, and ++ for any other value.
            return string.Format("SortMultiTarget({0}): {1}", this.MultiTargetParameter,
                this.SortIncreasing.ToLower().StartsWith("n") ? "--" : "++");
        }
    }
}
