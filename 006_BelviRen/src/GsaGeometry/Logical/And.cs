/*
 * Computes one merge point from several reference points and links every reference point to it.
 * Existence is combined with AND, but in Normal mode only when ApplyInLayoutMode starts with "y".
 * GetGeometry replaces MergeFlow.GetGeometry completely and reuses only its AdditionalRefPts,
 * PointId and LayoutHorizontalSeparation properties. In Normal mode the point sits beyond the
 * outermost reference offset at the averaged elevation; in other modes it takes the first
 * reference point's position. LocateAtRefPt can then move it onto the primary reference point in
 * either mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;


namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [GeometryTypeCode(GeometryTypeCodeEnum.And)]
    [BelviRen.GsaGeometry.MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class And : MergeFlow
    {


        public And() :
            base()
        {
            // With the "No" default, Normal-mode results are always marked existing, because
            // reference existence is folded into AllExist there only when this value starts with
            // "y".
            ApplyInLayoutMode = "No";
            // With "Yes", the finished point is moved onto the primary reference point after its
            // offset and elevation are computed, provided that point is found among the
            // references.
            LocateAtRefPt = "Yes";
        }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        [Param("Locate At RefPt", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string LocateAtRefPt { get; set; }


        #region ILogicalGeometry Members

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.And;
        }

        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points,
    out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {

            // Union keeps RefPoint first and drops repeats, so RefPoint "3" with AdditionalRefPts
            // "4, 3, ,5" gives 3, 4, 5. RefPoint itself is never filtered, so the list is never
            // empty and the elevation average below never divides by zero.
            List<ISaPointBase> RefPts = new List<ISaPointBase>();
            // Make sure base class RefPoint is included in the list with AdditionalRefPts, and no empty strings  or duplicates are included.
            string[] RefPtStrings = new[] { this.RefPoint }.Union(AdditionalRefPts.Split(",".ToCharArray()).Select(s => s.Trim()).Where(
                 s => s != string.Empty)).ToArray();

            // Convert refpt strings to refpts.
            RefPts.AddRange(RefPtStrings.Select(s => SaRtUtils.GetPoint()(s)));

            // Pt is the only point returned, and its Codes stay empty, so the inherited PointCodes
            // value is not applied here.
            SaPointBase Pt = new SaPointBase();
            Pt.GeometryId = GeometryId;
            Pt.Id = int.Parse(this.PointId);
            Pt.SetGeom(this);
            Pt.Codes = string.Empty;

            // The sign of side chooses the largest reference offset (positive) or the smallest
            // (otherwise), and it also sets the direction of the layout separation.
            double side = SaRtUtils.GetSide()();

            bool First = true;
            double elev = 0;
            double OffsetMin = 0.0;
            double OffsetMax = 0.0;
            // AllExist starts true and can only be cleared, so it ends true unless some reference
            // fails an existence check.
            bool AllExist = true;

            bool hostIsSaS = SaRtUtils.GetHostIsSaS()();

            foreach (ISaPointBase RefPt in RefPts)
            {
                // Normal mode gathers the offset range and the elevation sum over all references,
                // whether or not they exist.
                if (Mode == SaMode.Normal)
                {
                    if (First)
                    {
                        First = false;
                        OffsetMin = RefPt.Offset;
                        OffsetMax = RefPt.Offset;

                    }
                    else
                    {
                        if (RefPt.Offset < OffsetMin)
                        {
                            OffsetMin = RefPt.Offset;
                        }
                        if (RefPt.Offset > OffsetMax)
                        {
                            OffsetMax = RefPt.Offset;
                        }
                    }
                    elev += RefPt.Elevation;
                    // ToLower().StartsWith("y") accepts "Yes", "y" or "YES".
                    if (ApplyInLayoutMode.ToLower().StartsWith("y"))
                    {
                        AllExist &= RefPt.Exists;
                    }
                }
                else
                {
                    // Outside Normal mode the point takes the first reference's location, and the
                    // loop stops at the first reference that fails. In an SaS host a reference
                    // must also pass ActualExistsForCalcInSaS.
                    if (First)
                    {
                        First = false;
                        Pt.FromPoint(RefPt.ToPoint());
                    }
                    AllExist &= (RefPt.Exists && (!hostIsSaS || RefPt.ActualExistsForCalcInSaS()));
                    if (!AllExist)
                    {
                        break;
                    }
                }

            }

            // Example: offsets 2 and 5, elevations 10 and 20, side 1 and separation 1 give Offset
            // 5 + 1 = 6 and Elevation 15. With side -1, Offset is 2 - 1 = 1.
            if (Mode == SaMode.Normal)
            {
                if (side > 0)
                    Pt.Offset = OffsetMax;
                else
                    Pt.Offset = OffsetMin;

                // Get the horizontal layout separation.
                double temp = 0;
                // int.Parse requires RefPoint to hold an integer, or a FormatException is thrown.
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHorizontalSeparation, GetParentSubassembly(), SaRtUtils.GetPoint(),
                        int.Parse(this.RefPoint), side), out temp);

                Pt.Offset += (double)side * temp;
                Pt.Elevation = elev / RefPts.Count();

                // One MergeFlow link with empty codes runs to Pt from every reference point,
                // including references that do not exist.
                List<ISaLinkBase> Lnks = new List<ISaLinkBase>();
                foreach (ISaPointBase RefPt in RefPts)
                {
                    var Lnk = new SaLinkBase()
                        {
                            Codes = string.Empty,
                            Exists = true,
                            GeometryId = GeometryId,
                            Id = -1,
                            P0 = RefPt,
                            P1 = Pt,
                             LinkType = LinkTypeEnum.MergeFlow
                        }; // Always -1 for subassemblies..
                    Lnks.Add(Lnk);

                }
                Links = Lnks;
            }
            else
            {
                // No links are produced outside Normal mode.
                Links = null;
            }

            // Place the point at the referenced point when requested.
            if (SaRtUtils.ParseBool()(SaRtUtils.GetParamValue()(LocateAtRefPt, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()()), null))
            {
                int nRefPtId = -1;
                if (int.TryParse(this.RefPoint, out nRefPtId))
                {
                    // The search matches by the resolved points' Id. If no resolved reference
                    // carries the RefPoint number, Pt stays where it was computed.
                    ISaPointBase LocatePt = RefPts.FirstOrDefault(p => p.Id == nRefPtId);
                    if (LocatePt.IsNotNull())
                    {
                        Pt.FromPoint(LocatePt.ToPoint());
                    }
                }
            }

            Pt.Exists = AllExist;
            // In an SaS host the same AND result also sets the calculation existence flag.
            if (hostIsSaS)
            {
                Pt.SetActualExistsForCalcInSaS(AllExist);
            }
            Points = new ISaPointBase[] { Pt };

            Shapes = null;
            return true;
        }





        #endregion
    }
}
