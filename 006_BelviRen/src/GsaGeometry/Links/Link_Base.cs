/*
 * Defines straight link steps that join two points by id, plus a variant gated by a reference
 * point and a variant that adds midpoints. LinkBase holds the link id, the start and end point ids
 * and the code text. Its GetGeometry looks up both points through the runtime delegates and emits
 * exactly one link, which exists only when both endpoints exist. LinkWithRefPoint runs that same
 * build only when its reference point passes its test, and MultiPointLink adds midpoints to the
 * link that LinkBase built. Renumbering goes through SetMyLinkIds and OffsetLinkIds, which act on
 * the single link id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SybeTraAppUtils;
using System.Xml.Serialization;
using SybeTraAppUtils.Objects;
using System.Windows;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;

namespace BelviRen.GsaGeometry.Links
{
    /// <summary>
    /// A new link gets ids of "-1" for the link and both points, so FindErrors reports a
    /// zero-length link until the two point ids differ.
    /// </summary>
    [Serializable]
    public abstract class LinkBase : GsaGeometryBase, IGeomWithRefPoints
    {
        public LinkBase()
            : base()
        {
            LinkId = "-1";
            StartPointId = "-1";
            EndPointId = "-1";
            LinkCodes = string.Empty;
            
        }

        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();
            var baseErrors = base.FindErrors();

            // The point ids are compared as text, so "3" and "03" count as different points. This
            // link's own error is listed before any error from the base, which yields none.
            if (StartPointId == EndPointId)
            {
                errors.Add(Properties.Resources.ZeroLengthLinkStartPointIdEndPointId);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }

            return errors;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Gives a label only for this link's own id, such as "[12]". When the code text is not
        /// blank, it appends " Codes: " and that text resolved for layout with a factor of 1. Any
        /// other id gets an empty string.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            if (Id == LinkId)
            {
                var sbLabel = new StringBuilder();
                sbLabel = sbLabel.Append("[" + LinkId + "]");
                if (LinkCodes.Trim() != string.Empty)
                {
                    var sLinkCodes = GsaGeometryHelper.GetParamValueGseLayout(LinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sbLabel = sbLabel.Append(" Codes: " + sLinkCodes);
                }
                retVal = sbLabel.ToString();
                sbLabel.Length = 0; sbLabel = null;
            }
            return retVal;
        }

        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string StartPointId { get; set; }

        [Param("End Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string EndPointId { get; set; }

        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Builds the link without calling the base, so Points and Shapes come back null rather
        /// than as empty lists. LinkId must parse as an integer, or int.Parse throws. The code text
        /// is evaluated with -1 as the point id and the current side.
        /// </summary>
        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, 
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var saLinks = new List<ISaLinkBase>();
            var saLink = new SaLinkBase();
            saLink.Id = int.Parse(LinkId);
            saLink.Codes = SaRtUtils.GetParamValue()(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), -1, SaRtUtils.GetSide()());
            saLink.GeometryId = GeometryId;

            // Text that starts with Y after trimming, or that starts with T, marks the emitted
            // link hidden, in any letter case.
            saLink.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");

            var pt0 = SaRtUtils.GetPoint()(StartPointId);
            var pt1 = SaRtUtils.GetPoint()(EndPointId);
            // The link is still emitted when an endpoint is missing or does not exist. It then
            // carries Exists false and may hold a null P0 or P1.
            saLink.Exists = (pt0 != null && pt0.Exists) && (pt1 != null && pt1.Exists) ;
            saLink.P0 = pt0;
            saLink.P1 = pt1;

            saLink.LinkType = LinkTypeEnum.Normal;
            
            saLinks.Add(saLink);

            Links = saLinks;
            Shapes = null;
            Points = null;
            
            return true;
        }


        public override List<string> GetMyLinkIds()
        {
            return new List<string>() { LinkId };
        }

        /// <summary>
        /// Renumbering gives this step the seed as its only link id; for example, seed 4 gives "4".
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }

        /// <summary>
        /// Shifts only numeric ids at or above StartAt. With Offset 3 and StartAt 5, "7" becomes
        /// "10", while "4" and a non-numeric id stay unchanged.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int nLinkId = -1;
            if (int.TryParse(LinkId, out nLinkId))
            {
                if (nLinkId >= StartAt)
                {
                    nLinkId += Offset;
                    LinkId = nLinkId.ToString();
                }
            }
        }

        /// <summary>
        /// Reports both endpoint ids as the points this link refers to.
        /// </summary>
        public virtual IEnumerable<string> GetMyRefPointIds()
        {
            return new [] { StartPointId, EndPointId };
        }
    }

    /// <summary>
    /// A link built only when its reference point allows it. GetMyGeometryTypeCode returns the same
    /// code that the class attribute names.
    /// </summary>
    [Serializable]
    [GsaGeometry.GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.LinkWithRefPoint)]
    [GeometrySubcategory("Straight")]
    [GsaGeometry.MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class LinkWithRefPoint : LinkBase, IGeomWithRefPt
    {
        public LinkWithRefPoint() : base()
        {
            RefPoint = "-1";
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.LinkWithRefPoint;
        }

        [Param("Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false)]
        public string RefPoint { get; set; }


        /// <summary>
        /// This method hides the base method instead of overriding it. A caller holding the object
        /// as LinkBase still gets the start and end ids, while a caller holding it as
        /// LinkWithRefPoint gets only RefPoint.
        /// </summary>
        public new IEnumerable<string> GetMyRefPointIds()
        {
            return new[] { RefPoint };
        }


        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, 
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Points = null;
            Shapes = null;
            ISaPointBase ptOrgin = new SaPointBase();
            var originWasFound = false;
            ptOrgin = SaRtUtils.GetRefPoint()(RefPoint, out originWasFound);
            // The link is built when the reference point is found. If it is not found, the link is
            // built only in Calculate mode, either when the host is not SaS or when the looked-up
            // origin reports ActualExistsForCalcInSaS; that check runs only for an SaS host.
            // Otherwise no link is made, but true is still returned.
            if (originWasFound ||
                (Mode == Enumerations.SaMode.Calculate && (SaRtUtils.GetHostIsSaS()() == false || ptOrgin.ActualExistsForCalcInSaS())))
            {
                base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            }
            else
            {
                Links = null;
            }
            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // Doubles every bracket in the base label, so "[12] Codes: A" becomes "[[12]] Codes:
            // A". Brackets inside the resolved codes are doubled as well.
            return base.GetLinkLabelText(Id, GetPointCodesMethod).Replace("[", "[[").Replace("]", "]]");
        }
    }

    /// <summary>
    /// A plain two-point link with no extra properties; MultiPointLink reuses its geometry.
    /// </summary>
    [Serializable]
    [GsaGeometry.MinimumFeatureSet(Enumerations.FeatureSetEnum.BasicEdition)]
    [GsaGeometry.GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.Link)]
    [GeometrySubcategory("Straight")]
    public class Link : LinkBase
    {
        public Link()
            : base()
        {
        }


        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.Link;
        }
    }

    [Serializable]
    [GsaGeometry.MinimumFeatureSet(Enumerations.FeatureSetEnum.StandardEdition)]
    [GeometrySubcategory("Complex")]
    [GsaGeometry.GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.MultiPointLink)]
    public class MultiPointLink : Link
    {
        public MultiPointLink()
            : base()
        {
            this.MidPointIds = string.Empty;
            this.IgnoreNonExistingMidpoints = "No";
        }

        /// <summary>
        /// A comma-separated list of point ids. Each entry is trimmed, so "3, 4,5" gives 3, 4 and 5
        /// in that order.
        /// </summary>
        [Param("Mid Point Id List", ParamAttribute.ParamTypeEnum.PointIdList, false, Category = "_References")]
        public string MidPointIds { get; set; }

        [Param("Ignore Non-existing Midpoints", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string IgnoreNonExistingMidpoints { get; set; }


        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.MultiPointLink;
        }

        /// <summary>
        /// Relies on LinkBase always returning one link, then adds the midpoints to that same link
        /// object in list order.
        /// </summary>
        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, 
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            var link = Links.FirstOrDefault();
            if (link.IsNotNull())
            {
                // The ignore flag is evaluated through the parameter resolver with the start point
                // id as context, so StartPointId must parse as an integer here.
                var ignMissingPts = SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(IgnoreNonExistingMidpoints, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(StartPointId), SaRtUtils.GetSide()()), null);
                foreach (var sMpt in MidPointIds.Split(",".ToCharArray()).Select(s => s.Trim()))
                {
                    var ptMid = SaRtUtils.GetPoint()(sMpt);
                    // An id that resolves to no point is always skipped. A point that is found but
                    // does not exist is still added unless the ignore flag is true.
                    if (ptMid.IsNotNull())
                    {
                        if (ptMid.Exists || !ignMissingPts)
                        {
                            link.AddMidpoint(ptMid);
                        }
                    }
                }
            }
            return retVal;
        }
    }
}
