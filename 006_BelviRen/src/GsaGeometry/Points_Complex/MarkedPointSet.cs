namespace BelviRen.GsaGeometry.Points_Complex
{
using System;
using System.Collections.Generic;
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
    /// These marks are most prominent in roadway model Corridor Feature Lines and Profiles.  In corridor feature lines,
    /// use of marked points is the only way to store numeric "Z" information along the corridor model.  Setting this geometry's
    /// Marked Point Name parameter will track the current offset, elevation, and station in the Current Subassembly Point Stack.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MarkedPointSet)]
    public class MarkedPointSet:MarkedPointBase
    {
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.MarkedPointSet; }

        public override bool AllowAddLink()
        {
            return false;
        }

        public override bool IsGetGeometryImplemented() { return true; }

        /// <summary>
        /// Stores the reference point's position under the resolved name at the current station.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double mySide = SaRtUtils.GetSide()();

            bool sp1Exists = false;
            var sp1 = SaRtUtils.GetRefPoint()(this.RefPoint, out sp1Exists);

            var thisPt = new SaPointBase();

            thisPt.Codes = SaRtUtils.GetParamValue()(base.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide);
            thisPt.GeometryId = this.GeometryId;
            thisPt.SetGeom(this);
            thisPt.PointType = PointTypeEnum.MarkedPoint_Set;
            thisPt.Exists = sp1Exists;
            thisPt.Id = int.Parse(this.PointId);
            // The point sits exactly on the reference point; it adds no geometry of its own.
            thisPt.FromPoint(sp1.ToPoint());

            var markedPointName = SaRtUtils.GetParamValue()(base.MarkedPointName, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), mySide);
            // The resolved name, which may come from a parameter, is cached separately from the
            // entered name.
            base.CacheActualMarkedPointName(markedPointName);

            // In sample mode the mark is stored only when ApplyInLayoutMode starts with "y".
            if (Mode != SaMode.Sample || base.ApplyInLayoutMode.Trim().ToLowerInvariant().StartsWith("y"))
            {
                if (sp1Exists)
                {
                    SaRtUtils.SetMarkedPoint()(markedPointName, this.GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), thisPt.ToPoint());
                }
            }

            Points = new ISaPointBase[] { thisPt };

            Links = null;
            Shapes = null;
            return true;
        }

        protected override bool IsGet()
        {
            return false;
        }
    }
}
