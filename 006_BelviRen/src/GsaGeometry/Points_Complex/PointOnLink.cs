/*
 * Places one point on a chosen link at a side-signed offset from the reference point, taking its
 * elevation from whichever target link spans that offset. Target links come from an id list and
 * from a code list, and only links that exist are used. If the offset does not parse, the point
 * sits on the reference point. The point exists, and receives its codes, only when a link gives a
 * numeric elevation at the offset.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;
using BelviRen.GsaGeometry.Links;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Points_Complex
    {
    [GeometrySubcategory("Misc")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.PointOnLink)]
    public class PointOnLink : PointGeometryBase
        {   
        public PointOnLink() : base() 
            {
            Offset = "0.0";
            TargetLinkCodes = string.Empty;
            TargetLinkIds = string.Empty;
            }

        [Param("Offset", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Offset { get; set; }


        [Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetLinkCodes { get; set; }


        /// <summary>
        /// Holds comma-separated link ids. Entries that are not integers, or are negative, are
        /// dropped.
        /// </summary>
        [Param("Target Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetLinkIds { get; set; }


        /// <summary>
        /// Requires a non-blank offset and at least one of the code list and the id list. The base
        /// class errors follow this geometry's own errors.
        /// </summary>
        public override IEnumerable<string> FindErrors()
            {

            List<string> Errors = new List<string>();

            var I = base.FindErrors();

            if (Offset.IsNullOrWhitespace())
                {
                Errors.Add(Properties.Resources.MissingOffsetValue);
                }

            if (TargetLinkCodes.IsNullOrWhitespace() && TargetLinkIds.IsNullOrWhitespace())
                {
                Errors.Add(Properties.Resources.TargetLinkListOrCodeListNotSpecified);
                }

            if (I != null && I.Count() > 0)
                {
                Errors.AddRange(I);
                }

            return Errors;
            }


        public override bool AllowAddLink()
            {
            return true;
            }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
            {
            return GeometryTypeCodeEnum.PointOnLink;
            }


        public override bool IsGetGeometryImplemented()
            {
            return true;
            }

        /// <summary>
        /// Always returns true with exactly one point and no links or shapes. When the reference
        /// point is missing, the point has NaN coordinates and does not exist.
        /// </summary>
        public override bool GetGeometry(
                                        SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
                                        out IEnumerable<ISaPointBase> Points, 
                                        out IEnumerable<ISaLinkBase> Links, 
                                        out IEnumerable<ISaShapeBase> Shapes
                                        )
            {
            double MySide = SaRtUtils.GetSide()();

            ISaPointBase RefPt = new SaPointBase();
            Links = null;
            Shapes = null;
            var RefPtExists = false;
            RefPt = SaRtUtils.GetRefPoint()(RefPoint, out RefPtExists);
            var PtExists = false;

            double RetOffset = double.NaN;
            double RetElev = double.NaN;

            if (RefPtExists)
            {
                var CalcOffset = double.NaN;
                double PostSignedOffset = double.NaN;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Offset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide),
                                        out PostSignedOffset))
                    {
                    // Signs the offset for the side, so 2.5 on side -1 becomes -2.5.
                    CalcOffset = MySide * PostSignedOffset;
                    }

                // An offset that does not parse leaves CalcOffset as NaN.
                if (double.IsNaN(CalcOffset))
                    {
                    // If Offset is NaN, set the result point to the reference point.
                    RetOffset = RefPt.Offset;
                    // The point copies the reference position here, but PtExists stays false, so
                    // it is reported as not existing.
                    RetElev = RefPt.Elevation;
                    }
                else
                    {
                    RetOffset = CalcOffset;

                    // Find all the links that meet the criteria....
                    List<ISaLinkBase> TargetLinks = new List<ISaLinkBase>();

                    if (!string.IsNullOrWhiteSpace(TargetLinkIds))
                        {
                        // Uses the raw id text, not passed through the parameter resolver. For
                        // example, "3, x, 5" gives ids 3 and 5.
                        int[] LIds = TargetLinkIds.Split(",".ToCharArray()).Select(id => GetIdFromString(id)).Where(id => id >= 0).ToArray();
                        // Drops ids with no matching link and links whose Exists flag is false.
                        var LIDsByIdLinks = LIds.Select(id => SaRtUtils.GetLink()(id.ToString())).Where(lnk => lnk != null && lnk.Exists);

                        if (LIDsByIdLinks.Count() > 0)
                            {
                            TargetLinks.AddRange(LIDsByIdLinks);
                            }
                        }

                    if (!string.IsNullOrWhiteSpace(TargetLinkCodes))
                        {
                        // Matching against the raw code list is left to
                        // LinkUtilities.ValidateLinkCodes. A link found by both id and code is
                        // added twice.
                        var LIDsByCodeLinks = SaRtUtils.GetAllLinks()().Where(lnk => lnk.Exists && LinkUtilities.ValidateLinkCodes(lnk.Codes, TargetLinkCodes));

                        if (LIDsByCodeLinks.Count() > 0)
                            {
                            TargetLinks.AddRange(LIDsByCodeLinks);
                            }
                        }

                    // Now search all of the Links to see if the offset is inside those links.
                    if (TargetLinks.HasItems())
                        {
                        var LinkAtOffset = LinkUtilities.GetLinkAtOffset(TargetLinks, CalcOffset);
                        if (LinkAtOffset.IsNotNull())
                            {
                            RetElev = LinkUtilities.GetElevAtOffset(LinkAtOffset, CalcOffset);
                            // The point exists only when the spanning link gives a numeric
                            // elevation.
                            if (!double.IsNaN(RetElev))
                                {
                                PtExists = true;
                                }
                            }
                        }
                    }
                }

            var CalculatedPoint = new System.Windows.Point(RetOffset, RetElev);

            // Point codes are resolved only for an existing point; otherwise they stay empty.
            var PtCodes = PtExists ? SaRtUtils.GetParamValue()
                                                    (PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), MySide)
                                                    : string.Empty;

            var NewP = new SaPointBase()
                {
                Exists = PtExists,
                GeometryId  = GeometryId,
                Id = int.Parse(PointId),
                Codes = PtCodes
                };

            NewP.FromPoint(CalculatedPoint);
            NewP.SetGeom(this);

            Points = new ISaPointBase[] { NewP };

            return true;
            }


        /// <summary>
        /// Returns -1 for text that is not an integer, and the caller discards negative ids.
        /// </summary>
        int GetIdFromString(string id)
            {
            int Id = -1;

            if (int.TryParse(id, out Id) == false)
                Id = -1;
            // else - Id is set.

            return Id;
            }
        }    
    }
