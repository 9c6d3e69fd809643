/*
 * Extends the plain origin with an optional second point, the pre-process loop point.
 * UsePreProcessLoop drives it: it decides whether PreProcessLoopPointId is "2" or "-1", whether
 * GetMyPointIds lists one id or two, and whether GetGeometry emits the extra point. At runtime the
 * extra point starts on the origin and may be shifted by the layout deltas; when it moves, an
 * extension link joins it to the origin. Outside runtime, the IsPreProcessLoop flag decides which
 * of the two points exists. Label text and platform validation build on the Origin versions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using System.Xml.Serialization;
using SybeTraUiAttributes.PropertyGrid;

namespace BelviRen.GsaGeometry.Logical.Intellassembly
{
    [Serializable()]
    [GeometrySubcategory("Intellassembly")]
    [MinimumFeatureSet(FeatureSetEnum.UltimateEdition)]
    [GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.IntellassemblyOrigin)]
    public class IntellassemblyOrigin
        : BelviRen.GsaGeometry.Origin
    {
        /// <summary>
        /// Yes/No settings are stored as strings and tested with ToLower().StartsWith("y"), so
        /// "Yes" and "y" mean on and anything else means off. The concurrent processor and the loop
        /// point's existence in layout mode default to on.
        /// </summary>
        public IntellassemblyOrigin()
        {
            UsePreProcessLoop = "No";
            LayoutDeltaElevation = "0.0";
            LayoutDeltaOffset = "0.0";
            IsPreProcessLoop = false;
            UseVirtualLoop = "No";
            ResetTargetPointerOnVirtualLoop = "No";
            UseConcurrentProcessor = "Yes";
            CollapsePplInC3DLayoutMode = "No";
            PplExistsInC3DLayoutMode = "Yes";
        }

        #region Input Params
        [TriggerUpdateGeomComponentIds]
        [Param("Use Pre-Process Loop", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string UsePreProcessLoop { get; set; }

        [Param("Use Virtual Loop When Invoked", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string UseVirtualLoop { get; set; }

        [Param("Use Concurrent Processor", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string UseConcurrentProcessor { get; set; }

        [Param("Collapse PPL in C3D Layout Mode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string CollapsePplInC3DLayoutMode { get; set; }

        [Param("PPL Exists in C3D Layout Mode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string PplExistsInC3DLayoutMode { get; set; }

        [Param("Pre-Process Loop Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string PreProcessLoopPointId
        {
            // For example, "Yes" gives "2" and "No" gives "-1". The setter discards values, so
            // this id always follows UsePreProcessLoop.
            get { return UsePreProcessLoop.ToLower().StartsWith("y") ? "2" : "-1"; }
            set { }  // dummy property - may be set but needs no logic
        }

        [Param("ResetTargetPointerOnVirtualLoop", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ResetTargetPointerOnVirtualLoop { get; set; }

        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }


        #endregion
        #region Public Members

        public bool IsPreProcessLoopEnabled()
        {
            return UsePreProcessLoop.ToLower().StartsWith("y");
        }

        public bool CollapsePreProcessLoopInC3dLayoutMode()
        {
            return CollapsePplInC3DLayoutMode.ToLower().StartsWith("y");
        }

        public bool PreProcessLoopExistsInC3dLayoutMode()
        {
            return PplExistsInC3DLayoutMode.ToLower().StartsWith("y");
        }

        /// <summary>
        /// Not written by XML serialization. Outside runtime, GetGeometry reads it to decide
        /// whether the origin or the loop point exists.
        /// </summary>
        [XmlIgnore]
        [Ignore]
        public bool IsPreProcessLoop { get; set; }
        #endregion

        #region Overrides
        public override List<string> GetMyPointIds()
        {
            // For example, UsePreProcessLoop "Yes" gives ["1", "2"] and "No" gives ["1"].
            return (IsPreProcessLoopEnabled() ? new string[] { "1", "2" } : new string[] { "1" }).ToList();
        }

        protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntellassemblyOrigin;
        }

        private double MySide = double.NaN;

        public double GetSide()
        {
            return MySide;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            List<ISaPointBase> Pts = new List<ISaPointBase>();
            SaPointBase originP = new SaPointBase();
            // PointId comes from Origin and is always "1".
            originP.Id = int.Parse(this.PointId);
            originP.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), originP.Id, SaRtUtils.GetSide()());
            originP.GeometryId = GeometryId;

            // The origin sits at zero offset and zero elevation, and every other point here is
            // placed relative to it.
            originP.Elevation = 0;
            originP.Offset = 0;
            originP.IsOrigin = true;
            originP.SetGeom(this);
            originP.PointType = PointTypeEnum.IntellassemblyOrigin;
            Pts.Add(originP); // Origin is always there.


            // Stays null unless a shifted loop point needs its extension link.
            Links = null;
            
            // accommodate for the PPL in case its needed...
            bool isSaS = SaRtUtils.GetHostIsSaS()();

            if (IsPreProcessLoopEnabled())
            {
                SaPointBase PPL = new SaPointBase();
                PPL.Id = int.Parse(this.PreProcessLoopPointId);
                PPL.GeometryId = GeometryId;

                // The loop point starts on the origin's coordinates. Any later shift is added to
                // these.
                PPL.FromPoint(originP.ToPoint());
                PPL.IsOrigin = false;
                PPL.SetGeom(this);
                PPL.PointType = PointTypeEnum.IntellassemblyPreProcessLoopPoint;

                if (Mode == SaMode.Runtime)
                {
                    double deltaOffset = 0;
                    double deltaElevation = 0;
                    
                    double side = SaRtUtils.GetSide()();

                    PPL.Exists = PreProcessLoopExistsInC3dLayoutMode();
                    // The deltas are read only when the host is SaS, or when the point exists and
                    // is not collapsed. Otherwise they stay 0, the loop point stays on the origin,
                    // and no link is made.
                    if (isSaS ||
                        (PPL.Exists && !CollapsePreProcessLoopInC3dLayoutMode()))
                    {
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, this.GetParentSubassembly(),
                            SaRtUtils.GetPoint(), int.Parse(this.PointId), side), out deltaOffset);
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, this.GetParentSubassembly(),
                            SaRtUtils.GetPoint(), int.Parse(this.PointId), side), out deltaElevation);
                    }

                    // The offset is multiplied by side so the shift mirrors. For example, side -1,
                    // delta offset 2.0 and delta elevation 0.5 give the vector (-2.0, 0.5), which
                    // moves the loop point from (0, 0) to (-2.0, 0.5).
                    Vector deltaLayout = new Vector(side * deltaOffset, deltaElevation);
                    PPL.FromPoint(PPL.ToPoint() + deltaLayout);
                    // A zero-length vector leaves the point on the origin, and no link is drawn
                    // between coincident points.
                    if (deltaLayout.Length > 0)
                    {
                        SaLinkBase line_Points = new SaLinkBase();
                        line_Points.Id = -1;
                        line_Points.Codes = GetParentSubassembly().PointExtensionLinkCode;
                        line_Points.LinkType = LinkTypeEnum.TargetPointExtensionLine;
                        line_Points.GeometryId = GeometryId;
                        line_Points.P0 = originP;
                        line_Points.P1 = PPL;
                        Links = new ISaLinkBase[] { line_Points };
                    }
                }
                else
                {
                    // Outside runtime, exactly one of the origin and the loop point exists, chosen
                    // by IsPreProcessLoop.
                    originP.Exists = !IsPreProcessLoop;

                    PPL.Exists = IsPreProcessLoop;
                }
                Pts.Add(PPL);
            }

            // No 2d shapes here.

            Points = Pts;
            Shapes = null;
            return true;
        }        

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// For example, id "1" gives "(1)" followed by " Codes: " and the evaluated codes when
        /// codes are set. Id "2", with the loop enabled, gives "(2) Pre-Process Loop Point". Any
        /// other id gives an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            StringBuilder desc = new StringBuilder();
            try
            {
                if (Id == PointId)
                {
                    desc = desc.Append("(" + PointId + ")");
                    if (PointCodes.Trim() != string.Empty)
                    {
                        // Codes are evaluated in layout form with no point and a side of 1.0.
                        string codes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                        desc = desc.Append(" Codes: ");
                        desc = desc.Append(codes);
                    }
                }
                else if (Id == PreProcessLoopPointId)
                {
                    desc = desc.Append("(" + PreProcessLoopPointId + ")");
                    desc.Append(" Pre-Process Loop Point");
                }
                return desc.ToString();
            }
            finally
            {
                // ToString has already produced the returned string, so clearing the builder here
                // does not change the result.
                desc.Length = 0;
                desc = null;
            }
        }

        public override IEnumerable<string> ValidatePlatform(string PlatformDescriptor)
        {
            List<string> errors = new List<string>();
            IEnumerable<string> errors_base = base.ValidatePlatform(PlatformDescriptor);
            if (errors_base != null && errors_base.Count() > 0)
            {
                errors.AddRange(errors_base);
            }

            // For example, a descriptor ending in "2009" adds this message after any base errors.
            if (PlatformDescriptor.EndsWith("2009"))
            {
                errors.Add("Component is unsupported by the AutoCAD Civil 3D 2009 compatible runtime files.");
            }

            return errors;

        }
        #endregion
    }
}
