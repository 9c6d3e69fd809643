/*
 * Produces label text for this geometry's two links and eight points. Each label is the Id in
 * brackets for links or parentheses for points. When the raw code property is not blank, it adds "
 * Codes: " and the codes resolved through GetParamValueGseLayout, with no point and side 1.0. Link
 * labels also append the geotextile codes when the matching apply-geotextile flag parses true,
 * which matches how GetGeometry merges them. An Id that matches none of the configured ones yields
 * an empty string.
 */
using System;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using System.Text;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    public partial class MultiPipeWithBackfill
    {
        /// <summary>
        /// Uses the GetLinkLabelText override.
        /// </summary>
        /// <returns></returns>
        public override bool UseGetLabelText()
        {
            // Returning true makes these overrides the source of the label text.
            return true;
        }

        /// <summary>
        /// Gets the link label text.
        /// </summary>
        /// <param name="Id">The identifier.</param>
        /// <param name="GetPointCodesMethod">The get point codes method.</param>
        /// <returns></returns>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // Stays empty when the Id is neither the backfill nor the insulation link Id.
            string retVal = string.Empty;

            // specified link Id
            if (Id == BackfillLinkId)  // backfill
            {
                StringBuilder addPointData = new StringBuilder();
                // A backfill link with Id 12 starts as "[12]".
                addPointData = addPointData.Append("[" + BackfillLinkId + "]");

                // This test looks at the raw property strings, not resolved values. So a
                // geotextile code alone is enough to add a Codes section, which can end up empty
                // when the geotextile flag is off.
                if (BackfillLinkCodes.Trim() != string.Empty ||
                    GeotextileLinkCodes.Trim() != string.Empty)
                {
                    // Resolved for layout display with no point and side 1.0, then trimmed so the
                    // empty test below is reliable.
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(BackfillLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d).Trim();

                    // if geotextile applies to the backfill...
                    if (GsaGeometryHelper.ParseBool(GsaGeometryHelper.GetParamValueGseLayout(ApplyGeotextileToBackfill, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d), GsaGeometryHelper.GetDefaultTrueValStrings()))
                    {
                        // add a geotextile, if there is one...
                        string gtxPointCodes = GsaGeometryHelper.GetParamValueGseLayout(GeotextileLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                        // Joined with ", ", so "BF" and "Gtx" give "[12] Codes: BF, Gtx", and
                        // empty backfill codes give "[12] Codes: Gtx".
                        if (gtxPointCodes.Trim() != string.Empty)
                        {
                            if (thisPointCodes != string.Empty)
                            {
                                thisPointCodes = string.Format("{0}, {1}", thisPointCodes, gtxPointCodes);
                            }
                            else
                            {
                                thisPointCodes = gtxPointCodes;
                            }
                        }
                    }

                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                // retVal already holds a copy of the text, so clearing the builder does not change
                // the returned label.
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == InsulationLinkId)  // insulation
            {
                // Mirrors the backfill branch using the insulation codes and the insulation
                // geotextile flag. The AddInsulation setting is not consulted here.
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("[" + InsulationLinkId + "]");

                if (InsulationLinkCodes.Trim() != string.Empty ||
                    GeotextileLinkCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(InsulationLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d).Trim();

                    // if geotextile applies to the insulation...
                    if (GsaGeometryHelper.ParseBool(GsaGeometryHelper.GetParamValueGseLayout(ApplyGeotextileToInsulation, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d), GsaGeometryHelper.GetDefaultTrueValStrings()))
                    {
                        // add a geotextile, if there is one...
                        string gtxPointCodes = GsaGeometryHelper.GetParamValueGseLayout(GeotextileLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                        if (gtxPointCodes.Trim() != string.Empty)
                        {
                            if (thisPointCodes != string.Empty)
                            {
                                thisPointCodes = string.Format("{0}, {1}", thisPointCodes, gtxPointCodes);
                            }
                            else
                            {
                                thisPointCodes = gtxPointCodes;
                            }
                        }
                    }

                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }

            return retVal;
        }

        /// <summary>
        /// Gets the point label text.
        /// </summary>
        /// <param name="Id">The optionally specified point Id.</param>
        /// <param name="GetPointCodesMethod">The get point codes method.</param>
        /// <returns></returns>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // The Id is compared against the eight point Ids in a fixed order, and the first match
            // wins. If two properties hold the same Id, the earlier one labels it.
            string retVal = string.Empty;

            // specified point Id
            if (Id == PointId)  // Low Point
            {
                StringBuilder addPointData = new StringBuilder();
                // A low point with Id 5 and codes "Crown" gives "(5) Codes: Crown".
                addPointData = addPointData.Append("(" + PointId + ")");

                if (PointCodes.Trim() != string.Empty)
                {
                    // Unlike the link labels, resolved point codes are not trimmed before they are
                    // appended.
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == LeftPointId)  // Left Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + LeftPointId + ")");

                if (LeftPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(LeftPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == RightPointId)  // Right Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + RightPointId + ")");

                if (RightPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(RightPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == HighPointId)  // High Elevation Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + HighPointId + ")");

                if (HighPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(HighPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == BackfillLeftPointId)  // Backfill Left Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + BackfillLeftPointId + ")");

                if (BackfillLeftPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(BackfillLeftPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == BackfillRightPointId)  // Backfill Right Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + BackfillRightPointId + ")");

                if (BackfillRightPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(BackfillRightPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == InsulationLeftPointId)  // Insulation Left Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + InsulationLeftPointId + ")");

                if (InsulationLeftPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(InsulationLeftPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }
            else if (Id == InsulationRightPointId)  // Insulation Right Point
            {
                StringBuilder addPointData = new StringBuilder();
                addPointData = addPointData.Append("(" + InsulationRightPointId + ")");

                if (InsulationRightPointCodes.Trim() != string.Empty)
                {
                    string thisPointCodes = GsaGeometryHelper.GetParamValueGseLayout(InsulationRightPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0d);
                    addPointData = addPointData.Append(" Codes: " + thisPointCodes);
                }

                retVal = addPointData.ToString();
                addPointData.Length = 0;
                addPointData = null;
            }

            // Empty when the Id matches none of the eight point Ids.
            return retVal;
        }
    }
}
