/*
 * Builds a benched daylight: from a reference point, sloped faces drop or rise to a target
 * surface, broken by horizontal or gently sloped benches. Parameters are stored as strings and
 * resolved at run time through SaRtUtils.GetParamValue, so they can be literals or expressions.
 * GetGeometry always creates three points (cut, fill, daylight) and two links that start at the
 * reference point. In Normal mode it draws a fixed two-tier preview. In other modes it uses
 * CalcDaylight to find the surface hit and, when no simple hit applies, CalcBenchedDaylight to
 * walk tier by tier. That walk moves the shared daylight point and returns the face-top and
 * bench-end points, which become link midpoints.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// This type of daylight reaches the target surface in tiers of sloped faces separated by benches.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.BenchedDaylight)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class BenchedDaylight : DaylightBase
    {
        /// <summary>
        /// Every string parameter gets a non-null default because FindErrors calls StartsWith on
        /// the heights and GetGeometry calls Trim on the first-tier values and the variable name.
        /// An empty first-tier value makes GetGeometry fall back to the matching regular tier
        /// value. An empty variable name means no bench count is written back.
        /// </summary>
        public BenchedDaylight()
        {
            CutSlopeHeight = "10";
            CutSlopeMaxHeight = "10";
            CutBenchWidth = "10";
            FillSlopeHeight = "10";
            FillSlopeMaxHeight = "10";
            FillBenchWidth = "10";
            FaceOutside = "Yes";
            CutBenchSlope = "0.0";
            FillBenchSlope = "0.0";
            FirstTierCutSlopeHeight = String.Empty;
            FirstTierCutSlopeMaxHeight = String.Empty;
            FirstTierFillSlopeHeight = String.Empty;
            FirstTierFillSlopeMaxHeight = String.Empty;
            NumTiersVariableName = String.Empty;
        }

        /// <summary>
        /// Overrides CutSlopeHeight for the first cut face only. When it is blank or does not
        /// parse, GetGeometry uses CutSlopeHeight instead.
        /// </summary>
        [Param("First Tier Cut Slope Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String FirstTierCutSlopeHeight { get; set; }

        /// <summary>
        /// Overrides CutSlopeMaxHeight for the first cut face only, with the same fallback to the
        /// regular value when blank or unparsable.
        /// </summary>
        [Param("First Tier Cut Slope Max Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String FirstTierCutSlopeMaxHeight { get; set; }

        /// <summary>
        /// Fill counterpart of FirstTierCutSlopeHeight, falling back to FillSlopeHeight.
        /// </summary>
        [Param("First Tier Fill Slope Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String FirstTierFillSlopeHeight { get; set; }

        /// <summary>
        /// Fill counterpart of FirstTierCutSlopeMaxHeight, falling back to FillSlopeMaxHeight.
        /// </summary>
        [Param("First Tier Fill Slope Max Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String FirstTierFillSlopeMaxHeight { get; set; }

        /// <summary>
        /// Vertical rise of each cut face before a bench starts, taken as a magnitude. In the
        /// Normal-mode preview it also sets the face width as height divided by slope.
        /// </summary>
        [Param("Cut Slope Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String CutSlopeHeight { get; set; }

        /// <summary>
        /// A cut face is benched only when the total depth to the surface exceeds this value. For
        /// example, with height 10 and max 15, a depth of 12 daylights in one face, while a depth
        /// of 20 gets a bench after 10.
        /// </summary>
        [Param("Cut Slope Max Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String CutSlopeMaxHeight { get; set; }

        /// <summary>
        /// Horizontal length of each cut bench. In the Normal-mode preview it also serves as the
        /// face width when the slope is zero.
        /// </summary>
        [Param("Cut Bench Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public String CutBenchWidth { get; set; }

        /// <summary>
        /// Vertical drop of each fill face before a bench, handled like CutSlopeHeight but applied
        /// downward.
        /// </summary>
        [Param("Fill Slope Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String FillSlopeHeight { get; set; }

        /// <summary>
        /// Fill counterpart of CutSlopeMaxHeight: it limits how deep a fill face may go before a
        /// bench is inserted.
        /// </summary>
        [Param("Fill Slope Max Height", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public String FillSlopeMaxHeight { get; set; }

        /// <summary>
        /// Horizontal length of each fill bench, used like CutBenchWidth.
        /// </summary>
        [Param("Fill Bench Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public String FillBenchWidth { get; set; }

        /// <summary>
        /// After resolution, any value starting with "Y" in any case keeps the subassembly side.
        /// Any other value reverses the direction all offsets are built in.
        /// </summary>
        [Param("Face Outside", ParamAttribute.ParamTypeEnum.BoolYesNo, false, Category = "Logical Properties")]
        public String FaceOutside { get; set; }

        /// <summary>
        /// Ratio of vertical change to bench width, so 0.0 gives a level bench. A width of 10 with
        /// 0.02 changes elevation by 0.2 along the bench.
        /// </summary>
        [Param("Cut Bench Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual String CutBenchSlope { get; set; }

        /// <summary>
        /// Fill counterpart of CutBenchSlope, applied the same way along each fill bench.
        /// </summary>
        [Param("Fill Bench Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual String FillBenchSlope { get; set; }

        /// <summary>
        /// A variable name that receives the number of benches cut/filled into the final terrain
        /// when the daylight reaches the target surface.
        /// </summary>
        [Param("Bench Count Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public String NumTiersVariableName { get; set; }

        /// <summary>
        /// Returns the same code that the GeometryTypeCode attribute on the class declares.
        /// </summary>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.BenchedDaylight;
        }

        public override bool IsGetGeometryImplemented()
        {
            // This geometry allows alternate representation depending on mode.
            return true;
        }

        /// <summary>
        /// Checks only the four regular height parameters and appends the base class errors last. A
        /// value that begins with two backslashes skips its own check, and the checks for the other
        /// three values still run.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<String> errs = new List<String>();
            IEnumerable<String> baseErrs = base.FindErrors();
            Double maxTierHeight = Double.NaN;
            Double tierHeight = Double.NaN;
            Double maxFillTierHeight = Double.NaN;
            Double fillTierHeight = Double.NaN;

            // Each parsed value stays NaN unless its string parses, so NaN below means missing or
            // non-numeric.
            if (ConversionUtils.TryParseDouble(this.CutSlopeHeight, out Double tmp))
            {
                tierHeight = tmp;
            }
            tmp = Double.NaN;
            if (ConversionUtils.TryParseDouble(this.CutSlopeMaxHeight, out tmp))
            {
                maxTierHeight = tmp;
            }
            tmp = Double.NaN;
            if (ConversionUtils.TryParseDouble(this.FillSlopeHeight, out tmp))
            {
                fillTierHeight = tmp;
            }
            tmp = Double.NaN;
            if (ConversionUtils.TryParseDouble(this.FillSlopeMaxHeight, out tmp))
            {
                maxFillTierHeight = tmp;
            }

            // A height that parses to NaN reports missing or invalid, while a negative number such
            // as -5 reports the separate invalid-value error.
            if (!this.CutSlopeHeight.StartsWith("\\\\"))
            {
                if (Double.IsNaN(tierHeight))
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidOrMissingCutSlopeHeightValue);
                }
                else if (tierHeight < 0.0)
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidCutSlopeHeightValue);
                }
            }

            if (!this.FillSlopeHeight.StartsWith("\\\\"))
            {
                if (Double.IsNaN(fillTierHeight))
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidOrMissingFillSlopeHeightValue);
                }
                else if (fillTierHeight < 0.0)
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidFillSlopeHeightValue);
                }
            }

            if (!this.CutSlopeMaxHeight.StartsWith("\\\\"))
            {
                if (Double.IsNaN(maxTierHeight))
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidOrMissingCutSlopeMaxHeightValue);
                }
                else if ((!Double.IsNaN(tierHeight) && maxTierHeight < tierHeight) || maxTierHeight < 0.0)
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidCutSlopeMaxHeightValue);
                }
            }

            if (!this.FillSlopeMaxHeight.StartsWith("\\\\"))
            {
                if (Double.IsNaN(maxFillTierHeight))
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidOrMissingFillSlopeMaxHeightValue);
                }
                else if ((!Double.IsNaN(fillTierHeight) && maxFillTierHeight < fillTierHeight) || maxFillTierHeight < 0.0)
                {
                    errs.Add(BelviRen.Properties.Resources.InvalidFillSlopeMaxHeightValue);
                }
            }

            // Base errors come after this class's own errors in the returned list.
            if (baseErrs != null && baseErrs.Count() > 0)
            {
                errs.AddRange(baseErrs);
            }

            return errs;
        }

        /// <summary>
        /// Always returns true with Shapes set to null. Whether points exist is reported through
        /// their Exists flags. Every Int32.Parse on the id and RefPoint strings throws when the
        /// string is not an integer, so those parameters must hold plain numbers before geometry is
        /// requested.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
                            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Double superelevation;
            // SaS_side keeps the subassembly side unchanged. It is used to resolve link codes and
            // every numeric parameter, while side below may be reversed by FaceOutside.
            Double SaS_side = SaRtUtils.GetSide()();
            Boolean exists = false;
            // exists reports whether the reference point is present, and it seeds the Exists flag
            // of all three output points.
            ISaPointBase refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out exists);
            List<SaPointBase> outpoints = new List<SaPointBase>();
            List<SaLinkBase> outlinks = new List<SaLinkBase>();
            Double side = SaRtUtils.GetSide()();
            // side, possibly reversed here, drives both the point codes and the direction of every
            // offset vector built later.
            Boolean faceOutside = SaRtUtils.GetParamValue()(this.FaceOutside, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side).ToUpper().StartsWith("Y");
            if (!faceOutside)
            {
                side = side * -1.0;
            }

            SaPointBase cut1ptFront = new SaPointBase();
            SaPointBase fill1ptFront = new SaPointBase();
            SaPointBase dayFront = new SaPointBase();

            cut1ptFront.Id = Int32.Parse(this.CutPointId);
            fill1ptFront.Id = Int32.Parse(this.FillPointId);
            dayFront.Id = Int32.Parse(this.PointId);
            cut1ptFront.Codes = SaRtUtils.GetParamValue()(this.CutPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side);
            fill1ptFront.Codes = SaRtUtils.GetParamValue()(this.FillPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side);
            dayFront.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side);

            outpoints.AddRange(new SaPointBase[] { cut1ptFront, fill1ptFront, dayFront });
            // The loop bound 2 covers exactly the three points added just above.
            for (int p = 0; p <= 2; ++p)
            {
                SaPointBase pt = outpoints.ElementAt(p);
                pt.GeometryId = this.GeometryId;
                pt.SetGeom(this);
                pt.Exists = exists;
            }

            SaLinkBase cut1lkFront = new SaLinkBase();
            SaLinkBase fill1lkFront = new SaLinkBase();
            cut1lkFront.Id = Int32.Parse(this.CutLinkId);
            fill1lkFront.Id = Int32.Parse(this.FillLinkId);

            cut1lkFront.Codes = SaRtUtils.GetParamValue()(this.CutLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side);
            fill1lkFront.Codes = SaRtUtils.GetParamValue()(this.FillLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side);

            // Each link runs from the reference point (P0, set in the loop below) to its own end
            // point. The daylight point has no link of its own.
            cut1lkFront.P1 = cut1ptFront;
            fill1lkFront.P1 = fill1ptFront;

            outlinks.AddRange(new SaLinkBase[] { cut1lkFront, fill1lkFront });
            foreach (SaLinkBase lk in outlinks)
            {
                lk.P0 = refPoint;
                lk.GeometryId = this.GeometryId;
            }
            cut1lkFront.LinkType = LinkTypeEnum.DaylightCut;
            fill1lkFront.LinkType = LinkTypeEnum.DaylightFill;
            {
                superelevation = 0.0;
                // superelevation starts as the resolved Slope parameter. In every mode except
                // Normal, it is replaced by the superelevation resolved at the current station,
                // unless that result is NaN.
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Slope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out superelevation);

                if (Mode != SaMode.Normal)
                {
                    Double tmp = SaRtUtils.ResolveSuper()(SaRtUtils.GetParamValue()(this.Superelevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), this.GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), this.GetParentSubassembly());
                    if (!Double.IsNaN(tmp))
                    {
                        superelevation = tmp;
                    }
                }

                Double benchSlopeCut = 0.0, benchSlopeFill = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.CutBenchSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out benchSlopeCut);
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FillBenchSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out benchSlopeFill);

                Double cutTierHeight = 10.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.CutSlopeHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out cutTierHeight);
                // Heights and widths are used as magnitudes. Direction comes only from side and
                // from the sign given to superelevation later.
                cutTierHeight = Math.Abs(cutTierHeight);

                Double cutMaxTierHeight = 10.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.CutSlopeMaxHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out cutMaxTierHeight);
                cutMaxTierHeight = Math.Abs(cutMaxTierHeight);

                Double cutBench = 10.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.CutBenchWidth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out cutBench);
                cutBench = Math.Abs(cutBench);

                Double fillTierHeight = 10.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FillSlopeHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out fillTierHeight);
                fillTierHeight = Math.Abs(fillTierHeight);

                Double fillMaxTierHeight = 10.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FillSlopeMaxHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out fillMaxTierHeight);
                fillMaxTierHeight = Math.Abs(fillMaxTierHeight);

                Double fillBench = 10.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FillBenchWidth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out fillBench);
                fillBench = Math.Abs(fillBench);

                // Falls back to the regular height when the expression is blank or does not parse.
                // This value is therefore never NaN when it reaches CalcBenchedDaylight, and NaN
                // only appears there during recursion.
                Double cutHeightFirstTier = Double.NaN;
                if (this.FirstTierCutSlopeHeight.Trim() != String.Empty && ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FirstTierCutSlopeHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out Double firstLevelHeight))
                {
                    cutHeightFirstTier = firstLevelHeight;
                }
                else
                {
                    // This includes a blank expression.
                    cutHeightFirstTier = cutTierHeight;
                }

                Double cutMaxHeightFirstTier = Double.NaN;
                if (this.FirstTierCutSlopeMaxHeight.Trim() != String.Empty && ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FirstTierCutSlopeMaxHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out Double firstLevelMaxHeight))
                {
                    cutMaxHeightFirstTier = firstLevelMaxHeight;
                }
                else
                {
                    // This includes a blank expression.
                    cutMaxHeightFirstTier = cutMaxTierHeight;
                }

                // Same fallback for fill: an unparsable first-tier fill height uses the regular
                // fill height.
                Double fillTierHeightFirstTier = Double.NaN;
                if (this.FirstTierFillSlopeHeight.Trim() != String.Empty && (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FirstTierFillSlopeHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out Double firstTierHeight)))
                {
                    fillTierHeightFirstTier = firstTierHeight;
                }
                else
                {
                    fillTierHeightFirstTier = fillTierHeight;
                }

                Double fillMaxTierHeightFirstTier = Double.NaN;
                if (this.FirstTierFillSlopeMaxHeight.Trim() != String.Empty && (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.FirstTierFillSlopeMaxHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), SaS_side), out Double firstTierMaxHeight)))
                {
                    fillMaxTierHeightFirstTier = firstTierMaxHeight;
                }
                else
                {
                    fillMaxTierHeightFirstTier = fillMaxTierHeight;
                }
                {
                    // These lists are filled only by the Normal-mode preview. They become hidden
                    // midpoints on the cut and fill links at the end.
                    List<SaPointBase> breaklinels = new List<SaPointBase>();
                    List<SaPointBase> breaklinesR = new List<SaPointBase>();

                    // All three points start on the reference point, and each branch below moves
                    // them or leaves them there.
                    cut1ptFront.FromPoint(refPoint.ToPoint());
                    fill1ptFront.FromPoint(refPoint.ToPoint());
                    dayFront.FromPoint(refPoint.ToPoint());
                    {
                        Point hp; // hit point

                        Boolean reachesElevation = false;

                        // Normal mode draws a preview without consulting the target surface, and
                        // only when the reference point exists or the host is SaS.
                        if (Mode == SaMode.Normal)
                        {
                            if (exists || SaRtUtils.GetHostIsSaS()())
                            {
                                superelevation = Math.Abs(superelevation);

                                // Face width is height divided by slope. With height 10 and slope
                                // 0.5 the width is 20 and the rise is 0.5 × 20 = 10. With slope 0
                                // the width falls back to the bench width and the face is flat.
                                Double cutWidth = superelevation == 0 ? cutBench : Math.Abs(cutTierHeight / superelevation);
                                Double fillWidth = superelevation == 0 ? fillBench : Math.Abs(fillTierHeight / superelevation);

                                Vector CutVector = new Vector(cutWidth * side, 0);
                                Vector FillVector = new Vector(fillWidth * side, 0);

                                // The cut face climbs and the fill face descends by the same slope
                                // magnitude.
                                Vector CutVertUp = new Vector(0, Math.Abs(superelevation * cutWidth));
                                Vector FillVertDown = new Vector(0, -Math.Abs(superelevation * fillWidth));

                                // The vertical part also carries side, so with a negative side the
                                // bench elevation change is reversed compared with a positive
                                // side.
                                Vector CutVertTo = new Vector(cutBench * side, (side) * cutBench * benchSlopeCut);
                                Vector FillVertTo = new Vector(fillBench * side, (side) * fillBench * benchSlopeFill);

                                // The end point is two faces plus one bench. With side 1, height
                                // 10, slope 0.5, bench 10 and bench slope 0 from (0,0), the cut
                                // point lands at (50,20) and the fill point at (50,-20).
                                cut1ptFront.FromPoint(refPoint.ToPoint() + (2 * (CutVector + CutVertUp) + CutVertTo));
                                fill1ptFront.FromPoint(refPoint.ToPoint() + (2 * (FillVector + FillVertDown) + FillVertTo));

                                // The daylight takes whichever end point lies farther out in the
                                // side direction. In the example above it lands at (50,0), the
                                // mean of the two elevations.
                                if (side < 0.0)
                                {
                                    dayFront.Offset = cut1ptFront.Offset < fill1ptFront.Offset ? cut1ptFront.Offset : fill1ptFront.Offset;
                                }
                                else
                                {
                                    dayFront.Offset = cut1ptFront.Offset > fill1ptFront.Offset ? cut1ptFront.Offset : fill1ptFront.Offset;
                                }
                                dayFront.Elevation = (fill1ptFront.Elevation + cut1ptFront.Elevation) / 2;

                                SaPointBase breakPtF = new SaPointBase();
                                // The breakline points are the top of the first face and the end
                                // of the bench: (20,10) and (30,10) for cut in the example above,
                                // and (20,-10) and (30,-10) for fill.
                                breakPtF.FromPoint(refPoint.ToPoint() + CutVector + CutVertUp);
                                breaklinels.Add(breakPtF);

                                breakPtF = null;
                                breakPtF = new SaPointBase();
                                breakPtF.FromPoint(refPoint.ToPoint() + CutVector + CutVertUp + CutVertTo);
                                breaklinels.Add(breakPtF);

                                breakPtF = null;
                                breakPtF = new SaPointBase();
                                breakPtF.FromPoint(refPoint.ToPoint() + FillVector + FillVertDown);
                                breaklinesR.Add(breakPtF);

                                breakPtF = null;
                                breakPtF = new SaPointBase();
                                breakPtF.FromPoint(refPoint.ToPoint() + FillVector + FillVertDown + FillVertTo);
                                breaklinesR.Add(breakPtF);
                                // Each preview breakline point gets Id -1 and is hidden and
                                // deferred, so it shapes the link without becoming a numbered
                                // point.
                                foreach (SaPointBase pt in breaklinels.Union(breaklinesR))
                                {
                                    pt.Id = -1;
                                    pt.GeometryId = this.GeometryId;
                                    pt.SetGeom(this);
                                    pt.IsDeferred = true;
                                    pt.PointType = PointTypeEnum.Normal;
                                    pt.IsHidden = true;
                                }
                                // When only the SaS host allows the preview, the points are still
                                // placed but flagged as not existing for calculation.
                                if (!exists)
                                {
                                    cut1ptFront.SetActualExistsForCalcInSaS(false);
                                    fill1ptFront.SetActualExistsForCalcInSaS(false);
                                    dayFront.SetActualExistsForCalcInSaS(false);
                                }
                            }
                            else
                            {
                                // With no reference point and no SaS host, all points collapse
                                // onto the reference point and take its absent state.
                                cut1ptFront.FromPoint(refPoint.ToPoint());
                                fill1ptFront.FromPoint(refPoint.ToPoint());
                                dayFront.FromPoint(refPoint.ToPoint());

                                cut1ptFront.Exists = exists;
                                fill1ptFront.Exists = exists;
                                dayFront.Exists = exists;
                            }
                        }
                        else
                        {
                            // Outside Normal mode, CalcDaylight projects from the reference point
                            // at superelevation toward side. It reports cut or fill, whether the
                            // surface is reached directly, and the hit point.
                            Point daylightPoint = refPoint.ToPoint();
                            Boolean cut;
                            Boolean daylightLeft;
                            if (exists && CalcDaylight(SaRtUtils, refPoint.ToPoint(), superelevation, side > 0.0, false, out cut, out daylightLeft, out reachesElevation, out hp))
                            {
                                if (reachesElevation)
                                {
                                    // When the surface is reached directly, cut or fill is decided
                                    // by the reference point's elevation against the target
                                    // surface at the same X. A reference point below the surface
                                    // makes it cut.
                                    Double intermidate = SaRtUtils.GetElevationOnSurface()(this.TargetSurface, refPoint.ToPoint().X);
                                    cut1ptFront.Exists = refPoint.Elevation < intermidate;
                                    fill1ptFront.Exists = !cut1ptFront.Exists;

                                    dayFront.Exists = true;
                                    dayFront.FromPoint(hp);
                                    cut1ptFront.FromPoint(hp);
                                    fill1ptFront.FromPoint(hp);
                                }
                                else
                                {

                                    Double ci = 0.0;
                                    Double ch = 0.0;
                                    Double chi = 0.0;
                                    Double cchi = 0.0;
                                    Double firstTierMax = 0.0;
                                    Double bi = 0.0;
                                    SaLinkBase lk = null;

                                    // Selects the cut or fill parameter set. The superelevation
                                    // sign is forced positive for cut, so faces rise, and negative
                                    // for fill, so faces drop.
                                    if (cut)
                                    {
                                        ci = benchSlopeCut;
                                        ch = cutTierHeight;
                                        chi = cutHeightFirstTier;
                                        bi = cutBench;
                                        firstTierMax = cutMaxHeightFirstTier;
                                        cchi = cutMaxTierHeight;
                                        superelevation = Math.Abs(superelevation);
                                        lk = cut1lkFront;
                                    }
                                    else
                                    {
                                        ci = benchSlopeFill;
                                        ch = fillTierHeight;
                                        chi = fillTierHeightFirstTier;
                                        bi = fillBench;
                                        firstTierMax = fillMaxTierHeightFirstTier;
                                        cchi = fillMaxTierHeight;
                                        superelevation = -Math.Abs(superelevation);
                                        lk = fill1lkFront;
                                    }
                                    // CalcBenchedDaylight moves dayFront and sets its Exists flag
                                    // as a side effect. The returned list holds the intermediate
                                    // face-top and bench-end points in walk order.
                                    IEnumerable<Point> rslt = CalcBenchedDaylight(SaRtUtils, dayFront, daylightPoint, superelevation, chi, firstTierMax, ch, cchi, ci, bi, side > 0.0);
                                    if (dayFront.Exists)
                                    {
                                        if (rslt.Count() > 0)
                                        {
                                            // The intermediate points become midpoints only on the
                                            // active link, so the other link keeps just its two
                                            // ends.
                                            lk.AddMidpoints(rslt.Select(mpt => { ISaPointBase pb = new SaPointBase(); pb.FromPoint(mpt); return pb; }));
                                        }

                                        // The active side's end point is moved onto the daylight
                                        // point and the other side is marked absent.
                                        if (cut)
                                        {
                                            cut1ptFront.FromPoint(dayFront.ToPoint());
                                            cut1ptFront.Exists = true;
                                            fill1ptFront.Exists = false;
                                        }
                                        else
                                        {
                                            fill1ptFront.FromPoint(dayFront.ToPoint());
                                            fill1ptFront.Exists = true;
                                            cut1ptFront.Exists = false;
                                        }
                                        if (NumTiersVariableName.Trim() != String.Empty)
                                        {
                                            // Each full bench adds two points, the face top and
                                            // the bench end. A tier that ends on the bench adds
                                            // only one, so the odd count is rounded up: 3 points
                                            // give 1.5, which rounds to 2, and 5 give 2.5, which
                                            // rounds to 3.
                                            Int32 num = Convert.ToInt32(Math.Ceiling(rslt.Count() / 2.0));
                                            SaRtUtils.SetVariableValue()(NumTiersVariableName, num, this.GetParentSubassembly());
                                        }
                                    }
                                    else
                                    {
                                        // The walk found no daylight, so neither end point exists.
                                        // dayFront keeps the false flag set by the walk.
                                        cut1ptFront.Exists = false;
                                        fill1ptFront.Exists = false;
                                    }
                                }
                            }
                            else
                            {
                                // Either the reference point is absent or CalcDaylight found no
                                // surface, so nothing exists.
                                cut1ptFront.Exists = false;
                                fill1ptFront.Exists = false;
                                dayFront.Exists = false;
                            }
                        }
                        // Only the Normal-mode preview adds breakline points, so in other modes
                        // these lists are empty and nothing is added here.
                        if (breaklinels.Count > 0)
                        {
                            cut1lkFront.AddMidpoints(breaklinels.Cast<ISaPointBase>());
                        }
                        if (breaklinesR.Count > 0)
                        {
                            fill1lkFront.AddMidpoints(breaklinesR.Cast<ISaPointBase>());
                        }
                    }
                    Points = outpoints.Cast<ISaPointBase>();
                    Links = outlinks.Cast<ISaLinkBase>();
                    Shapes = null;
                    return true;
                }
            }
        }

        /// <summary>
        /// Walks one tier per call. If the straight slope from CurrentHP reaches the surface within
        /// the max tier height, the daylight goes there. Otherwise it adds a face top and checks
        /// whether a flat shot from that point hits the surface within the bench length. If not, it
        /// adds a bench end and recurses. Each recursive call passes NaN for the first-tier values
        /// so that the regular heights take over.
        /// </summary>
        private IEnumerable<Point> CalcBenchedDaylight(SubassemblyRuntimeUtilities SaRtUtils, ISaPointBase DaylightPoint, Point CurrentHP, Double Slope, Double FirstTierSlopeHeight, Double FirstTierSlopeMaxHeight, Double SlopeHeight, Double SlopeMaxHeight, Double BenchSlope, Double BenchWidth, Boolean LookRight)
        {
            Point hp = new Point();
            List<Point> AddedPoints = new List<Point>();

            Boolean cut = false;
            Boolean daylightLeft;
            Boolean reachesElevation;

            Double tierHeight = Double.IsNaN(FirstTierSlopeHeight) ? SlopeHeight : FirstTierSlopeHeight;
            Double tierMaxHeight = Double.IsNaN(FirstTierSlopeMaxHeight) ? SlopeMaxHeight : FirstTierSlopeMaxHeight;
            // A non-positive height, or a max below the height, cannot form a tier, so the
            // daylight is marked absent and the list comes back empty.
            if (tierHeight > 0.0 && tierMaxHeight >= tierHeight)
            {
                if (CalcDaylight(SaRtUtils, CurrentHP, Slope, LookRight, true, out cut, out daylightLeft, out reachesElevation, out hp))
                {
                    // depth is the vertical distance from the current point to where the slope
                    // meets the surface, compared against the allowed face height.
                    Double depth = Math.Abs(CurrentHP.Y - hp.Y);
                    if (depth > tierMaxHeight)
                    {
                        Double lk = LookRight ? 1.0 : -1.0;
                        // This is the sign of Slope, so the face rises for cut and drops for fill.
                        // With tierHeight 10, Slope -0.5 and LookRight, the face-top vector is
                        // (20, -10).
                        Double FirstSlopeFactor = Slope / Math.Abs(Slope);

                        Vector SlopeUpToBench = new Vector(lk * Math.Abs(tierHeight / Slope), (FirstSlopeFactor) * tierHeight);
                        // The bench's vertical change is BenchWidth × BenchSlope, so a width of 10
                        // with slope 0.02 gives 0.2.
                        Vector BenchFollowthenDown = new Vector(lk * BenchWidth, BenchWidth * BenchSlope);

                        Point ptMove = CurrentHP + SlopeUpToBench;

                        AddedPoints.Add(ptMove);

                        Point newPt = new Point();
                        Boolean benchBeatsNewSlope = false;
                        // A level projection from the face top finds where the ground would meet
                        // the bench.
                        if (CalcDaylight(SaRtUtils, ptMove, 0.0, LookRight, true, out cut, out daylightLeft, out reachesElevation, out newPt))
                        {
                            Vector slopeBeat = newPt - ptMove;

                            // If the flat hit is no farther than the full bench, the surface meets
                            // the bench. For example, a hit 6 away on a bench of 10 lands the
                            // daylight 6 along, and the bench slope is then not applied.
                            if (slopeBeat.Length <= BenchFollowthenDown.Length)
                            {
                                benchBeatsNewSlope = true;
                                BenchFollowthenDown = slopeBeat;
                            }
                        }
                        if (benchBeatsNewSlope)
                        {
                            hp = ptMove + BenchFollowthenDown;
                            DaylightPoint.Exists = true;
                            DaylightPoint.FromPoint(hp);
                        }
                        else
                        {
                            AddedPoints.Add(ptMove + BenchFollowthenDown);

                            // The bench end becomes the start of the next tier. Union keeps the
                            // order but drops any returned point equal to one already in the list.
                            AddedPoints = AddedPoints.Union(CalcBenchedDaylight(SaRtUtils, DaylightPoint, AddedPoints.Last(), Slope, double.NaN, double.NaN, SlopeHeight, SlopeMaxHeight, BenchSlope, BenchWidth, LookRight)).ToList();
                        }
                    }
                    else
                    {
                        DaylightPoint.Exists = true;
                        DaylightPoint.FromPoint(hp);
                    }
                }
                else
                {
                    DaylightPoint.Exists = false;
                }
            }
            else
            {
                DaylightPoint.Exists = false;
            }
            // The list is empty when the first face reached the surface within its max height or
            // when no surface was hit.
            return AddedPoints;
        }
    }
}
