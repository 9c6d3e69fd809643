/*
 * Builds one complex link whose point chain is stitched together from existing links of invoked
 * subassemblies that carry the target codes. GetGeometry resolves the reference point, filters and
 * sorts the matching links, and walks them end to end into _LinkPoints before calling the base
 * GetGeometry. GetLinkPoints returns that chain. The chain is cleared at the start of every
 * GetGeometry call, so it stays empty when the reference point or every matching link is missing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.MathUtils;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using LayoutGeometryHelper;

namespace BelviRen.GsaGeometry.Links
{
    [Serializable()]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.ComplexLinkFromInvokedSubassemblyLinks)]
    public class ComplexLinkFromInvokedSubassemblyLinks : ComplexLinkWithRefPointBase
    {
        /// <summary>
        /// This property provides the ability to specify for which
        /// linki codes a link will be constructed.  Here the link
        /// codes which will be sought are an exact match of the
        /// code list given here.
        /// </summary>
        [Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string TargetLinkCodes
        {
            get;
            set;
        }

        /// <summary>
        /// Point chain rebuilt by each GetGeometry call; GetLinkPoints returns this same list.
        /// </summary>
        private List<Point> _LinkPoints = new List<Point>();

        public ComplexLinkFromInvokedSubassemblyLinks()
            : base()
        {
            // Set to empty rather than left null, so FindErrors can call Trim on it and report a
            // missing code list.
            this.TargetLinkCodes = string.Empty;
        }

        public override bool GetGeometry(
            BelviRen.Enumerations.SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {

            this._LinkPoints.Clear();
            bool refFound = false;
            // The found flag from this lookup gates all link gathering below; without it the chain
            // stays empty.
            this.OriginOverride = SaRtUtils.GetRefPoint()(this.RefPoint, out refFound);
            this.OriginExistsOverride = refFound;

            if (refFound)
            {
                // The code list is evaluated as a parameter expression before matching, and
                // RefPoint must parse as an integer here or int.Parse throws.
                string tgtCodes = SaRtUtils.GetParamValue()(this.TargetLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
                var linksColl = SaRtUtils.GetLinksCollection()();

                // A link is kept only if it exists, comes from an invoked subassembly, and its
                // codes pass ValidateLinkCodes against the evaluated list.
                var targLinks = linksColl.Cast<BelviRen.SaGeometryBase.SaLinkBase>().Where(l => l.Exists && l.IsInvokedSa && BelviRen.GsaGeometry.Links.LinkUtilities.ValidateLinkCodes(l.Codes, tgtCodes));
                if (targLinks.Count() > 0)
                {
                    List<Point> lpl = new List<Point>();
                    
                    // Offsets are multiplied by side before sorting, so each link's key is its
                    // smaller side-adjusted end offset. With side -1, a link with ends at -3 and
                    // -1 gets key 1, and one with ends at -6 and -4 gets key 4, so the first one
                    // starts the chain.
                    double side = SaRtUtils.GetSide()();

                    // Put links in order from start to end
                    List<SaLinkBase> linksList = targLinks.OrderBy(l => (l.P1.Offset * side) < (l.P0.Offset * side) ? l.P1.Offset * side : l.P0.Offset * side).ToList();

                    // Add points for first link, flipping if the first link found is second rather than
                    // the first link in order of travel along hte complex link.
                    var lplt = linksList.First().GetAllPoints().Select(p => p.ToPoint());
                    Point fp = lplt.First();
                    // The first link is reversed when its first point lies further along
                    // side-adjusted X than its last. With side 1 and end X values of 5 then 2, its
                    // points are turned to run from 2 to 5.
                    if (fp.X*side > lplt.Last().X*side)
                    {
                        lplt = lplt.Reverse();
                    }
                    lpl.AddRange(lplt);

                    // lp is the chain's open end, and every later link must touch it.
                    Point lp = lplt.Last();

                    // The starting link is removed, so the search below only sees links not yet in
                    // the chain.
                    linksList.RemoveAt(0);
                    
                    // while more links, see if one's last point is the same as the previous link's first. If so, add to points list and remove from links.
                    if (linksList.Count > 0)
                    {
                        bool cannotFindMore = false;
                        do
                        {
                            bool haveFoundNext = false;
                            // Each pass takes the first remaining link that has either end
                            // co-located with lp. A match at P0 appends its mid points and then P1
                            // as stored. A match at P1 appends the mid points reversed and then
                            // P0, so the chain keeps running one way. The matched end itself is
                            // not added, since it coincides with lp.
                            for (int i = 0; i < linksList.Count(); i++)
                            {
                                var onLink = linksList.ElementAt(i);

                                if (LinkUtilities.IsCoLocated(onLink.P0.ToPoint(), lp))
                                {
                                    haveFoundNext = true;
                                    linksList.Remove(onLink);
                                    lpl.AddRange(onLink.GetMidPoints().Select(p => p.ToPoint()));
                                    lpl.Add(onLink.P1.ToPoint());
                                    break;
                                }
                                else if (LinkUtilities.IsCoLocated(onLink.P1.ToPoint(), lp))
                                {
                                    haveFoundNext = true;
                                    linksList.Remove(onLink);
                                    lpl.AddRange(onLink.GetMidPoints().Select(p => p.ToPoint()).Reverse());
                                    lpl.Add(onLink.P0.ToPoint());
                                    break;
                                }
                            }

                            // The loop ends when a pass finds no touching link or no links remain,
                            // and links that never touch the chain are left out of it.
                            if (haveFoundNext == false)
                            {
                                cannotFindMore = true;
                            }
                            else
                            {
                                lp = lpl.Last();
                            }

                        } while (!cannotFindMore && linksList.Count() > 0);
                    }

                    // The finished chain replaces the cleared list just before the base
                    // GetGeometry call at the end.
                    this._LinkPoints = lpl;
                }
            }

            return base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
        }

        protected override IEnumerable<Point> GetLinkPoints()
        {
            return this._LinkPoints;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ComplexLinkFromInvokedSubassemblyLinks;
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> Errors = new List<string>();
            IEnumerable<string> BaseErrors = base.FindErrors();

            // A blank code list is reported first, and base errors follow it. An empty list is
            // returned when there are none.
            if (this.TargetLinkCodes.Trim() == string.Empty)
            {
                Errors.Add(global::BelviRen.Properties.Resources.TargetLinkCodesListNotSpecified);
            }

            if (BaseErrors != null && BaseErrors.Count() > 0)
            {
                Errors.AddRange(BaseErrors);
            }

            return Errors;
        }
    }
}
