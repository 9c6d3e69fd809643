/*
 * Places one point relative to a reference point on the same side. The horizontal move is
 * DeltaOffset times side, or, outside layout mode, an absolute offset from OffsetTarget converted
 * to a delta. Outside layout mode the elevation is read from TargetSurface at the final offset; in
 * layout mode a fixed LayoutDeltaElevation is added instead. With no reference point both deltas
 * stay zero and the point is flagged as missing. FindErrors checks that TargetSurface is present
 * and free of a modifier.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometrySubcategory("Surface")]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.DeltaOffsetOnSurface)]
    public class DeltaOffsetOnSurface : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// String defaults; TargetSurface starts empty, so FindErrors reports it until one is
        /// chosen.
        /// </summary>
        public DeltaOffsetOnSurface() : base()
        {
            DeltaOffset = "1.0";
            OffsetTarget = string.Empty;
            TargetSurface = string.Empty;
            LayoutDeltaElevation = "1.0";
        }

        /// <summary>
        /// Replaces the literal 1.0 defaults with the configured offset and elevation, converted
        /// with ToString.
        /// </summary>
        public void SetDefaultValues()
        {
            DeltaOffset = BelviRen.Properties.Settings.Default.DefaultDeltaOffset.ToString();
            LayoutDeltaElevation = BelviRen.Properties.Settings.Default.DefaultDeltaElevation.ToString();
        }

        /// <summary>
        /// This class's errors come first in the list, followed by any that the base FindErrors
        /// reports.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var fErrors = new List<string>();

            var fErrorsOverride = base.FindErrors();

            // Whitespace-only names count as missing because of Trim.
            if (TargetSurface.Trim() == string.Empty)
            {
                fErrors.Add(Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }

            // The C# literal is a double backslash followed by MOD[; ToUpper makes the match
            // ignore case, so a target surface carrying such a modifier is rejected.
            if (TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))
            {
                fErrors.Add(Properties.Resources.TargetSurfaceNoModifier);
            }

            if (fErrorsOverride != null && fErrorsOverride.Count() > 0)
            {
                fErrors.AddRange(fErrorsOverride);
            }

            return fErrors;
        }

        [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string DeltaOffset { get; set; }

        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }
        
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.DeltaOffsetOnSurface;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var fSide = SaRtUtils.GetSide()();

            ISaPointBase fInPoint = new SaPointBase();
            bool fRefPointExists = false;
            fInPoint = SaRtUtils.GetRefPoint()(RefPoint, out fRefPointExists);

            // These stay zero when the reference point is missing, so the output lands on the
            // reference point with Exists false.
            double fDeltaOffset = 0.0;
            double fDeltaElevation = 0.0;
            if (fRefPointExists)
            {
                double fDeltaOffset1 = Double.NaN;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide), out fDeltaOffset1))
                {
                    // Side-signed, e.g. DeltaOffset 3 on side -1 moves the point 3 to the left.
                    fDeltaOffset = fSide * fDeltaOffset1;
                }
                if (Mode != SaMode.Layout)
                {
                    double fDeltaOffset2 = Double.NaN;
                    // An empty OffsetTarget is skipped before resolving; a value that does not
                    // parse keeps the DeltaOffset result.
                    if (OffsetTarget != string.Empty &&
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide), out fDeltaOffset2))
                    {
                        // The target is an absolute offset, so the reference offset is removed,
                        // e.g. target 10, side 1, reference at 4 gives a delta of 6.
                        fDeltaOffset = (fSide * fDeltaOffset2) - fInPoint.Offset;
                    }

                    // Surface elevation at the final offset minus the reference elevation, so
                    // adding the vector lands the point exactly on TargetSurface.
                    var fOutElevation = SaRtUtils.GetElevationOnSurface()(TargetSurface, fInPoint.Offset + fDeltaOffset);
                    fDeltaElevation = fOutElevation - fInPoint.Elevation;
                }
                else
                {
                    // Layout uses the elevation value as given, without side, and ignores
                    // OffsetTarget and TargetSurface.
                    double fCurLayoutDeltaElevation = Double.NaN;
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide), out fCurLayoutDeltaElevation))
                        fDeltaElevation = fCurLayoutDeltaElevation;
                }
            }
            var fV = new Vector(fDeltaOffset, fDeltaElevation);
            // Codes are resolved only for an existing reference point; otherwise they are empty.
            var fPointcodes = fRefPointExists ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide) : string.Empty;

            var fOutPoint = new SaPointBase();
            fOutPoint.Exists = fRefPointExists;
            fOutPoint.GeometryId = GeometryId;
            fOutPoint.Id = int.Parse(PointId);
            fOutPoint.FromPoint(fInPoint.ToPoint() + fV);
            fOutPoint.Codes = fPointcodes;
            fOutPoint.SetGeom(this);

            // One point only; Links and Shapes are null and the method always returns true.
            Points = new ISaPointBase[] { fOutPoint };
            Links = null;
            Shapes = null;

            return true;
        }
    }
}
