/*
 * Joins several flow branches into one end point and links every incoming reference point to it.
 * The references are RefPoint plus the comma-separated AdditionalRefPts. GetGeometry resolves
 * them, then SetEndPoint places the point and decides its existence before links are built, so a
 * subclass overriding SetEndPoint changes placement without touching link creation. The end point
 * exists when any reference exists, which makes this an OR merge. In Normal mode it sits one
 * layout separation beyond the outermost reference on the current side, at the references'
 * averaged elevation; in other modes it takes the position of the first existing reference.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [GeometrySubcategory("Flow Control")]
    [BelviRen.GsaGeometry.MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MergeFlow)]

    public class MergeFlow : LogicalGeometryBase, ITerminatesTraceForward, IRequiresSetDefaultValuesInEditor
    {


        public MergeFlow() :
            base()
        {
            AdditionalRefPts = string.Empty;
            LayoutHorizontalSeparation = "1.0";
            PointId = "-1"; PointCodes = string.Empty;
        }

        public void SetDefaultValues()
        {
            // Uses the same configured conditional horizontal separation as ConditionalBase.
            LayoutHorizontalSeparation = Properties.Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
        }

        [Param("Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string PointCodes { get; set; }

        [Param("Additional RefPts", ParamAttribute.ParamTypeEnum.PointIdList, false, Category = "_References")]
        public string AdditionalRefPts { get; set; }



        [Param("LayoutHorizontalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutHorizontalSeparation { get; set; }

        [Param("Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string PointId { get; set; }





        public override IEnumerable<string> GetMyRefPointIds()
        {

            // Extra references are trimmed and merged without duplicates, so "4, 5" adds "4" and
            // "5". A blank AdditionalRefPts returns the base references alone.
            if (AdditionalRefPts.Trim() != string.Empty)
            {
                return base.GetMyRefPointIds().Union(AdditionalRefPts.Split(",".ToCharArray()).Select(s => s.Trim()));
            }
            else
            {
                return base.GetMyRefPointIds();
            }
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MergeFlow;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }


        /// <summary>
        /// Pt starts missing and becomes existing as soon as any reference exists. In an SaS host
        /// every reference counts toward offset and elevation; outside an SaS host only existing
        /// references count.
        /// </summary>
        protected virtual void SetEndPoint(SaPointBase Pt, IEnumerable<ISaPointBase> RefPts, double side,
    SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {

            bool First = true;
            double elev = 0;
            double OffsetMin = 0.0;
            double OffsetMax = 0.0;
            double temp = 0.0;

            Pt.Exists = false;
            bool hostIsSaS = SaRtUtils.GetHostIsSaS()();
            if (hostIsSaS)
            {
                Pt.SetActualExistsForCalcInSaS(false);
            }

            // n counts the references in the elevation average, so outside an SaS host missing
            // references do not pull the average down.
            int n = 0;

            foreach (ISaPointBase RefPt in RefPts)
            {
                if (Mode == SaMode.Normal)
                {
                    if (First)
                    {
                        if (hostIsSaS || RefPt.Exists)
                        {
                            First = false;
                            OffsetMin = RefPt.Offset;
                            OffsetMax = RefPt.Offset;
                        }
                    }
                    else
                    {
                        if (hostIsSaS || RefPt.Exists)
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
                    }
                    if (hostIsSaS || RefPt.Exists)
                    {
                        n++;
                        elev += RefPt.Elevation;
                    }
                    if (RefPt.Exists)
                    {
                        Pt.Exists = true;
                        if (hostIsSaS)
                        {
                            Pt.SetActualExistsForCalcInSaS(true);
                        }
                    }
                    else if (hostIsSaS)
                    {
                        // In an SaS host, a missing reference that still passes its calculation
                        // check keeps the end point live for calculation.
                        if (RefPt.ActualExistsForCalcInSaS())
                        {
                            Pt.SetActualExistsForCalcInSaS(true);
                        }
                    }
                }
                else
                {
                    // Outside Normal mode Pt copies the first existing reference and stops. If no
                    // reference exists, Pt keeps its initial position and stays missing.
                    if (RefPt.Exists)
                    {
                        Pt.FromPoint(RefPt.ToPoint());
                        Pt.Exists = true;
                        if (hostIsSaS)
                        {
                            Pt.SetActualExistsForCalcInSaS(true);
                        }
                        break;
                    }
                }
            }

            if (Mode == SaMode.Normal)
            {
                // Because Mode is Normal in this branch, the block runs whether or not Pt exists.
                // Example: references at offset 2 (existing, elevation 10) and offset 8 (missing,
                // elevation 30), side 1, separation 1, no SaS host: n is 1, Offset is 2 + 1 = 3
                // and Elevation is 10. With no existing reference, Offset is side times separation
                // and Elevation is 0, since n of 0 divides by 1.
                if (Pt.Exists || Mode == SaMode.Normal || Pt.ActualExistsForCalcInSaS())
                {
                    if (side > 0)
                        Pt.Offset = OffsetMax;
                    else
                        Pt.Offset = OffsetMin;

                    // Get the horizontal layout separation.
                    temp = 0;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHorizontalSeparation, GetParentSubassembly(), SaRtUtils.GetPoint(),
                            int.Parse(this.RefPoint), side), out temp);

                    Pt.Offset += (double)side * temp;
                    Pt.Elevation = elev / (n == 0 ? 1 : n);
                }
            }
        }


        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            List<ISaPointBase> RefPts = new List<ISaPointBase>();
            // Make sure base class RefPoint is included in the list with AdditionalRefPts, and no empty strings  or duplicates are included.
            string[] RefPtStrings = new[] { this.RefPoint }.Union(AdditionalRefPts.Split(",".ToCharArray()).Select(s => s.Trim()).Where(
                 s => s != string.Empty)).ToArray();

            // Convert refpt strings to refpts.
            RefPts.AddRange(RefPtStrings.Select(s => SaRtUtils.GetPoint()(s)));

            SaPointBase Pt = new SaPointBase();
            Pt.GeometryId = GeometryId;
            Pt.Id = int.Parse(this.PointId);
            Pt.SetGeom(this);

            double side = SaRtUtils.GetSide()();
            // Values starting with Y or T in any case, such as "yes" or "True", hide the point.
            Pt.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");

            // Codes are resolved through the same parameter lookup as the separation values.
            Pt.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint),
                side);
            // SetEndPoint must run before the link test below, because it sets Pt.Exists and the
            // SaS calculation flag that the test reads.
            SetEndPoint(Pt, RefPts, side, Mode, SaRtUtils);

            // Now set links...
            if (Mode == SaMode.Normal)
            {
                // Links are made only for a live end point. There is one per reference, including
                // missing references, and each carries the parent's FlowLinkCode and Pt's hidden
                // state.
                if (Pt.Exists || (SaRtUtils.GetHostIsSaS()() && Pt.ActualExistsForCalcInSaS()))

                {
                    List<ISaLinkBase> Lnks = new List<ISaLinkBase>();
                    foreach (ISaPointBase RefPt in RefPts)
                    {
                        var Lnk = new SaLinkBase()
                            {
                                Codes = GetParentSubassembly().FlowLinkCode,
                                Exists = true,
                                GeometryId = GeometryId,
                                Id = -1,
                                P0 = RefPt,
                                P1 = Pt,
                                 LinkType = LinkTypeEnum.MergeFlow,
                                 IsHidden = Pt.IsHidden
                            }; // Always -1 for subassemblies..
                        Lnks.Add(Lnk);

                    }
                    Links = Lnks;
                }
                else
                {
                    Links = null;
                }
            }
            else
            {
                Links = null;
            }

            Points = new ISaPointBase[] { Pt };

            Shapes = null;
            return true;
        }

        public override void SetMyPointIds(int seed)
        {
            PointId = seed.ToString();
        }

        public override List<string> GetMyPointIds()
        {
            return new[] { PointId }.ToList();
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int PtId = -1;
            // Only an id at or above StartAt is shifted: PointId 12 with Offset 3 and StartAt 10
            // gives 15. A non-numeric id is left untouched.
            if (int.TryParse(PointId, out PtId))
            {
                if (PtId >= StartAt)
                {
                    PtId += Offset;
                    PointId = PtId.ToString();
                }
            }

        }

        /// <summary>
        /// The label ignores Id and always shows this point's id in parentheses, for example "(7)".
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            return string.Format("({0})", PointId);
        }

    }

}
