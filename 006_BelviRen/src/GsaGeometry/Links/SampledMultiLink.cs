/*
 * Produces one link between the start and end reference points whose shape traces a path over
 * other links already built in the subassembly. GetGeometry gathers candidate target links from
 * the comma-separated ID list and from the code rule. It then finds which candidate touches or
 * contains each endpoint and hands the candidates to LinkUtilities to build a chain of step
 * vectors. Those vectors are summed from the start point into masked virtual midpoints on the new
 * link. When no path can be made the link is still returned, but it is flagged as not existing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;

namespace BelviRen.GsaGeometry.Links
{
    #region SampledMultiLink

    /// <summary>
    /// A link between a start and an end point that follows the target links matched
    /// by ID or code rule, adding the points of the followed path as midpoints.
    /// </summary>
    [System.Serializable]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.SampledMultiLink)]
    [GeometrySubcategory("Complex")]
    public class SampledMultiLink : LinkBase
    {
        /// <summary>
        /// Both target lists start empty, so a fresh instance collects no candidate links and its
        /// link will not exist until at least one list is filled.
        /// </summary>
        public SampledMultiLink()
        {
            TargetLinkCodes = string.Empty;
            TargetLinkIds = string.Empty;
        }
        #region Public Properties

        [Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetLinkCodes { get; set; }

        [Param("Target Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetLinkIds { get; set; }

        #endregion

        #region Public Methods

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.SampledMultiLink;
        }

        /// <summary>
        /// Turns one entry of the ID list into an int, using -1 for anything that does not parse.
        /// Int32.TryParse accepts surrounding white space, so " 5" gives 5 while "x" or "" gives
        /// -1, which the caller then drops.
        /// </summary>
        private int GetIdFromString(string id)
        {
            int idInt = -1;
            if(!System.Int32.TryParse(id, out idInt))
            {
                idInt = -1;
            }
            return idInt;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            List<BelviRen.SaGeometryBase.ISaLinkBase> links = new List<BelviRen.SaGeometryBase.ISaLinkBase>();

            SaGeometryBase.SaLinkBase lnk = new SaGeometryBase.SaLinkBase();
            lnk.Id = Int32.Parse(LinkId);
            lnk.Codes = SaRtUtils.GetParamValue()(this.LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), -1, SaRtUtils.GetSide()());
            lnk.GeometryId = this.GeometryId;
            // The link is hidden when the value begins with Y or T in any letter case, such as
            // "Yes" or "true"; other values, including empty, leave it visible.
            lnk.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");

            bool p0Exists = false;
            BelviRen.SaGeometryBase.ISaPointBase p0 = SaRtUtils.GetRefPoint()(this.StartPointId, out p0Exists);
            bool p1Exists = false;
            BelviRen.SaGeometryBase.ISaPointBase p1 = SaRtUtils.GetRefPoint()(this.EndPointId, out p1Exists);

            // The link is only considered further when both endpoints resolve and exist; otherwise
            // target searching is skipped and a non-existing link is returned.
            lnk.Exists = p0 != null && p0Exists != false && p1 != null && p1Exists;

            lnk.P0 = p0;
            lnk.P1 = p1;

            lnk.LinkType = SaGeometryBase.LinkTypeEnum.Normal;

            if (lnk.Exists)
            {
                List<BelviRen.SaGeometryBase.ISaLinkBase> targetLinks = new List<BelviRen.SaGeometryBase.ISaLinkBase>();

                if (!string.IsNullOrWhiteSpace(this.TargetLinkIds))
                {
                    // Example: "3, x,5" yields the IDs 3 and 5. Each ID is looked up, and only
                    // links that are found and exist are kept.
                    var parts = this.TargetLinkIds.Split(",".ToCharArray());
                    var intIds = parts.Select(id => this.GetIdFromString(id)).Where(id => id >= 0).ToArray();
                    var idMatchLinks = intIds.Select(id => SaRtUtils.GetLink()(id.ToString())).Where(lnks => lnks != null && lnks.Exists);

                    if (idMatchLinks.Count() > 0)
                    {
                        targetLinks.AddRange(idMatchLinks);
                    }
                }

                if (!string.IsNullOrWhiteSpace(this.TargetLinkCodes))
                {
                    // Every existing link whose codes satisfy the code rule is added after the ID
                    // matches, so a link matched both ways appears twice in the candidate list.
                    var codeMatchLinks = SaRtUtils.GetAllLinks()().Where(link => link.Exists && LinkUtilities.ValidateLinkCodes(link.Codes, this.TargetLinkCodes));

                    if (codeMatchLinks.Count() > 0)
                    {
                        targetLinks.AddRange(codeMatchLinks);
                    }
                }

                SaGeometryBase.SaLinkBase p0Link = null;
                SaGeometryBase.SaLinkBase p1Link = null;
                
                // The first pass matches endpoints by point ID: a candidate with the start point
                // as its P0 or P1 becomes p0Link, and likewise for the end point. Later matches
                // replace earlier ones until both are set, then the loop stops. A single link
                // holding both points sets both in the same iteration.
                foreach (SaGeometryBase.SaLinkBase targLnk in targetLinks)
                {
                    if ((targLnk.P0.Id == p0.Id) || targLnk.P1.Id == p0.Id)
                    {
                        p0Link = targLnk;

                        if (p1Link != null)
                        {
                            break;
                        }
                    }

                    if ((targLnk.P0.Id == p1.Id) || targLnk.P1.Id == p1.Id)
                    {
                        p1Link = targLnk;

                        if (p0Link != null)
                        {
                            break;
                        }
                    }
                }

                // This is the fallback when no candidate shares the start point's ID: take the
                // first candidate the point lies on geometrically.
                if (p0Link == null)
                {
                    foreach (SaGeometryBase.SaLinkBase targLnk in targetLinks)
                    {
                        if (LinkUtilities.IsOnLink(p0, targLnk))
                        {
                            p0Link = targLnk;
                            break;
                        }
                    }
                }

                if (p1Link == null)
                {
                    foreach (SaGeometryBase.SaLinkBase targLnk in targetLinks)
                    {
                        if (LinkUtilities.IsOnLink(p1, targLnk))
                        {
                            p1Link = targLnk;
                            break;
                        }
                    }
                }
                
                List<Vector> path = new List<Vector>();
                bool pathMade = false;

                if (p0Link != null && p1Link != null)
                {
                    // When both endpoints are on the same link, the path is just the stretch of
                    // that link's points between them.
                    if (p0Link.Id == p1Link.Id)
                    {
                        path.AddRange(LinkUtilities.GetPartialPath(p0.ToPoint(), p1.ToPoint(), p0Link.GetAllPoints().Select(p => p.ToPoint()).ToArray()));
                        pathMade = true;
                    }
                    else
                    {
                        // Otherwise LinkUtilities.MakePath searches across all candidates from the
                        // start point toward the link holding the end point. It fills path with
                        // step vectors and reports whether it succeeded.
                        pathMade = LinkUtilities.MakePath(p0.ToPoint(), p1.ToPoint(), p1Link.Id, targetLinks.Cast<SaGeometryBase.SaLinkBase>().ToArray(), path);

                        if (!pathMade)
                        {
                            path.Clear();
                            pathMade = LinkUtilities.MakePath(p0.ToPoint(), p1.ToPoint(), p1Link.Id, targetLinks.Cast<SaGeometryBase.SaLinkBase>().ToArray(), path);
                        }
                    }
                }

                // From here on, existence depends only on whether a path was built, so missing or
                // disconnected targets leave the link non-existing.
                lnk.Exists = pathMade;

                if (pathMade)
                {
                    Point pt = p0.ToPoint();
                    // Each step vector is added to the running position, so midpoints are
                    // cumulative. From (0,0) with steps (1,0),(0,2),(3,1) the midpoints are (1,0)
                    // and (1,2); the final step is not turned into a midpoint, and the link runs
                    // on to P1.
                    for (int p = 0; p < path.Count - 1; p++)
                    {
                        pt = pt + path[p];

                        // Midpoints get ID -1, are virtual and masked, and point back to this
                        // geometry through SetGeom.
                        SaGeometryBase.SaPointBase saPt = new SaGeometryBase.SaPointBase();
                        saPt.FromPoint(pt);
                        saPt.Id = -1;
                        saPt.IsVirtual = true;
                        saPt.GeometryId = this.GeometryId;
                        saPt.SetGeom(this);
                        saPt.PointType = SaGeometryBase.PointTypeEnum.Masked;

                        lnk.AddMidpoint(saPt);
                    }
                }
            }

            // The link is returned even when it does not exist. No points or shapes are produced,
            // and the method reports true on every path.
            links.Add(lnk);

            Links = links;

            Shapes = null;
            Points = null;

            return true;
        }

        #endregion
    }

    #endregion
}
