/*
 * Places one point displaced from a reference point by a delta offset and a delta elevation, both
 * read as parameter expressions resolved by the runtime. The offset delta is multiplied by the
 * side, so a positive value moves outward on either side. Outside Sample mode, a non-empty offset
 * or elevation target replaces the matching delta with the distance from the reference point to
 * the target value. When the reference point is missing, both deltas stay 0 and codes are empty.
 * The point is then emitted at the reference location and marked as not existing.
 */
namespace BelviRen.GsaGeometry.Points_Complex
{
using System;
using System.Collections.Generic;
using System.ComponentModel;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen;
using System.Collections;
using System.Xml.Serialization;
using BelviRen.Autodesk.Civil.Runtime;
using System.Diagnostics.Contracts;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.DeltaElevationDeltaOffset)]
    [GeometrySubcategory("OffsetElevation")]
    public class DeltaElevationDeltaOffset : PointGeometryBase
    {
        #region ctor
        public DeltaElevationDeltaOffset()
        {
            // Zero deltas place a new point exactly on its reference point; empty targets switch
            // the target override off.
            this.DeltaElev = "0.0";
            this.ElevationTarget = string.Empty;
            this.DeltaOffset = "0.0";
            this.OffsetTarget = string.Empty;
        }
        #endregion
        #region Public properties
        [Param("Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string DeltaElev { get; set; }

        [Param("Elevation Target Parameter Name", ParamAttribute.ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string DeltaOffset { get; set; }

        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }
        #endregion
        #region overrides
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.DeltaElevationDeltaOffset; }
        public override bool IsGetGeometryImplemented() { return true; }
        public override bool GetGeometry
            (SaMode Mode
            , SubassemblyRuntimeUtilities SaRtUtils
            , out IEnumerable<ISaPointBase> Points
            , out IEnumerable<ISaLinkBase> Links
            , out IEnumerable<ISaShapeBase> Shapes)
        {
            double mySide = SaRtUtils.GetSide()();
            ISaPointBase start = new SaPointBase();
            bool exists = false;
            // The lookup result replaces the placeholder created above, and exists reports whether
            // the reference point is present.
            start = SaRtUtils.GetRefPoint()(this.RefPoint, out exists);
            double delOffset = 0.0;
            double delElev = 0.0;
            double parsedValue = double.NaN;
            if (exists)
            {
                parsedValue = double.NaN;
                // A value that does not parse leaves delOffset at 0.
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                {
                    // For example, a delta of 2 on side -1 moves the point by -2 relative to the
                    // reference.
                    delOffset = mySide * parsedValue;
                }
                parsedValue = double.NaN;
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaElev, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                {
                    delElev = parsedValue;
                }               
                // Targets are consulted only outside Sample mode and take precedence over the
                // deltas read above.
                if (Mode != SaMode.Sample)
                {
                    parsedValue = double.NaN;
                    if (this.OffsetTarget != string.Empty && SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.OffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                    {
                        // The target is used as an absolute offset without side scaling: target 10
                        // with reference offset 4 gives a delta of 6, landing at offset 10.
                        delOffset = parsedValue - start.Offset;
                    }
                    parsedValue = double.NaN;
                    if (this.ElevationTarget != string.Empty && SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.ElevationTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                    {
                        // An elevation target of 101.5 with reference elevation 100 gives a delta
                        // of 1.5.
                        delElev = parsedValue - start.Elevation;
                    }
                }                
            }
            var V = new System.Windows.Vector(delOffset, delElev);
            // Point codes are resolved only for an existing reference point.
            var codes = exists ? SaRtUtils.GetParamValue()(base.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide) : string.Empty;
            var sp = new SaPointBase();
            sp.Exists = exists;
            sp.GeometryId = this.GeometryId;
            // PointId must hold an integer, or int.Parse throws.
            sp.Id = int.Parse(this.PointId);
            sp.FromPoint(start.ToPoint() + V);
            sp.Codes = codes;
            sp.SetGeom(this);
            Points = new ISaPointBase[] { sp };
            Links = null;
            Shapes = null;
            return true;
        }
        #endregion

    }
}
