/*
 * Places one point at an absolute elevation and at a delta offset from a reference point, with
 * both values read as parameter expressions resolved by the runtime. The elevation is turned into
 * a delta against the reference point's elevation, so one vector added to the reference gives the
 * result. Outside Sample mode, non-empty offset and elevation targets take precedence over the
 * parameters. A missing reference point leaves both deltas at 0 and codes empty. The point then
 * sits at the reference location and is marked as not existing.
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
    [GeometrySubcategory("OffsetElevation")]
    [GeometryTypeCode(GeometryTypeCodeEnum.ElevationDeltaOffset)]
    public class ElevationDeltaOffset : PointGeometryBase
    {
        #region ctor
        public ElevationDeltaOffset()
        {
            this.DeltaOffset = "0.0";
            this.Elevation = "0.0";
            this.OffsetTarget = string.Empty;
            this.ElevationTarget = string.Empty;
        }
        #endregion
        #region public properties
        [Param("Elevation", ParamAttribute.ParamTypeEnum.Elevation, false, Category = "Geometry")]
        public string Elevation { get; set; }

        [Param("Elevation Target Parameter Name", ParamAttribute.ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string DeltaOffset { get; set; }

        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }
        #endregion
        #region overrides
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.ElevationDeltaOffset; }
        public override bool IsGetGeometryImplemented() { return true; }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double mySide = SaRtUtils.GetSide()();
            ISaPointBase start = new SaPointBase();
            bool exists = false;
            // The lookup replaces the placeholder above, and exists reports whether the reference
            // point is present.
            start = SaRtUtils.GetRefPoint()(this.RefPoint, out exists);

            double delOffset = 0.0;
            double delElev = 0.0;
            double parsedValue = double.NaN;
            if (exists)
            {
                // A value that does not parse leaves delOffset at 0.
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                {
                    // The side scales the delta so a positive value moves outward; 2 on side -1
                    // becomes -2.
                    delOffset = mySide * parsedValue;
                }
                parsedValue = double.NaN;
                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Elevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                {
                    // An Elevation of 102 over a reference at 100 gives a delta of 2, landing the
                    // point at 102.
                    delElev = parsedValue - start.Elevation;
                }

                if (Mode != SaMode.Sample)
                {
                    parsedValue = double.NaN;
                    if (this.OffsetTarget != string.Empty && SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.OffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                    {
                        // Here the target is scaled by the side before subtracting: target 10 on
                        // side -1 with reference offset -4 gives -10 - (-4) = -6, landing at -10.
                        delOffset = mySide * parsedValue - start.Offset;
                    }
                    parsedValue = double.NaN;
                    if (this.ElevationTarget != string.Empty && SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.ElevationTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out parsedValue))
                    {
                        // An elevation target overrides the Elevation parameter and is computed
                        // the same way.
                        delElev = parsedValue - start.Elevation;
                    }
                } 
            }
            var V = new System.Windows.Vector(delOffset, delElev);
            // Codes are resolved only when the reference point exists.
            var codes = exists ? SaRtUtils.GetParamValue()(base.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide) : string.Empty;
            var sp = new SaPointBase();
            sp.Exists = exists;
            sp.GeometryId = this.GeometryId;
            sp.Id = int.Parse(this.PointId);
            // The point is the reference point moved by the combined vector.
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
