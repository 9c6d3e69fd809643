/*
 * Reads a named marked point at the current station and places its single point there. The stored
 * position is looked up only when three things hold: the mode is not Sample or ApplyInLayoutMode
 * starts with y, the reference point exists, and GetHostIsSaS returns false. If the name is not
 * found, the point sits on the reference point and is marked as not existing. Otherwise the point
 * is placed at the reference point, shifted by the layout deltas in Sample mode only. The method
 * returns true in every case.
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
using System.Windows;
using System.Diagnostics.Contracts;
using static BelviRen.GsaGeometry.GsaGeometryHelper;


    /// <summary>
    /// "Marked points" in PriteRia are tracked in the PriteRia Host model in the Current Subassembly point Stack.
    /// These marks are most prominent in roadway model Corridor Feature Lines and Profiles.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MarkedPointGet)]
    public class MarkedPointGet : MarkedPointBase, IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// The layout deltas are used only on the fallback path below, and only in Sample mode.
        /// </summary>
        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }
        public MarkedPointGet()
        {
            // The defaults place the preview point 1.0 out from the reference at the same
            // elevation.
            this.LayoutDeltaElevation = "0.0";
            this.LayoutDeltaOffset = "1.0";
        }        
        #region IRequiresSetDefaultValuesInEditor Members

        public void SetDefaultValues()
        {
            // The editor replaces the constructor defaults with the application settings values,
            // converted to strings.
            this.LayoutDeltaElevation = BelviRen.Properties.Settings.Default.DefaultDeltaElevation.ToString();
            this.LayoutDeltaOffset = BelviRen.Properties.Settings.Default.DefaultDeltaOffset.ToString();
        }

        #endregion
        #region overrides
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.MarkedPointGet; }

        public override bool IsGetGeometryImplemented() { return true; }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double mySide = SaRtUtils.GetSide()();

            bool ableToCreateAPoint = true;
            bool sp1Exists = false;
            var sp1 = SaRtUtils.GetRefPoint()(this.RefPoint, out sp1Exists);

            
            var thisPt = new SaPointBase();
            // Codes are resolved even when the reference point is missing.
            thisPt.Codes = SaRtUtils.GetParamValue()(base.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide);
            thisPt.GeometryId = this.GeometryId;
            thisPt.SetGeom(this);
            thisPt.PointType = PointTypeEnum.MarkedPoint_Get;
            thisPt.Exists = sp1Exists;
            thisPt.Id = int.Parse(this.PointId);

            var markedPointName = SaRtUtils.GetParamValue()(base.MarkedPointName, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide);
            // The resolved name is cached before either branch runs.
            base.CacheActualMarkedPointName(markedPointName);

            if ((Mode != SaMode.Sample || base.ApplyInLayoutMode.Trim().ToLowerInvariant().StartsWith("y"))
                && sp1Exists && !SaRtUtils.GetHostIsSaS()())
            {
                Point retVal;
                
                // The station comes from the parent subassembly's own runtime utilities.
                if (SaRtUtils.GetMarkedPoint()(markedPointName, this.GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), out retVal))
                {
                    thisPt.FromPoint(retVal);
                }
                else
                {
                    // When the name is not found, the point takes the reference location and is
                    // flagged as missing.
                    thisPt.FromPoint(sp1.ToPoint());
                    thisPt.Exists = false;
                }
            }
            else
            {
                double delOffset;
                double delElevation;
                // Parse results are not checked, so the deltas take whatever the helper writes
                // out.
                SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out delOffset);
                delOffset *= mySide;
                SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide), out delElevation);
                // Outside Sample mode this branch means a missing reference or a host for which
                // GetHostIsSaS is true, and the point stays on the reference. In Sample mode on
                // side -1 with deltas 1.0 and 0.0, the shift is (-1, 0).
                var delPoint = Mode == SaMode.Sample ? new Vector(delOffset, delElevation) : new Vector();
                thisPt.FromPoint(sp1.ToPoint() + delPoint);
            }

            Points = new ISaPointBase[] { thisPt };

            Links = null;
            Shapes = null;
            return ableToCreateAPoint;
        }
        protected override bool IsGet()
        {
            return true;
        }
        #endregion
    }
}
