/*
 * In plot mode, builds a rollback marker point at a target point shifted by a layout offset, and
 * joins it to the reference point with a link bent into a parabola. In other modes, it instead
 * records the target point id as a nullified path point in the parent subassembly of the target
 * point. Both modes start from the same marker point, whose id comes from PointId. Only plot mode
 * returns links and points.
 */
using BelviRen.AssemblyInfo.PropertyAttributes;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry.Logical.ReferenceParameter;
using BelviRen.GsaGeometry.Parameter;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Windows;
using BelviRen.Utilities;
using BelviRen.GsaGeometry.Links;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Rollback-derived flow-control element whose only behavior beyond its type code is
    /// GetGeometry.
    /// </summary>
    [Serializable()]
    [GeometrySubcategory("Flow Control")]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.NullifyPath)]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class NullifyPath : Rollback
    {
        #region Constructor

        public NullifyPath()
            : base()
        {
        }

        #endregion

        #region Override Geometry Base Method

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.NullifyPath;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// The caller passes the mode and a runtime utility object whose members return delegates
        /// for resolving points, parameters and side. The results come back through the three out
        /// collections.
        /// </summary>
        public override bool GetGeometry(SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            //Get the side value
            double side = SaRtUtils.GetSide()();

            bool success = false;
            bool RequestedPointExists = false;
            List<ISaPointBase> MyPoints = new List<ISaPointBase>();

            // RequestedPointExists reports whether RefPoint resolved to a point, but only the
            // non-plot branch checks it.
            ISaPointBase Origin = SaRtUtils.GetRefPoint()(this.RefPoint, out RequestedPointExists);
            ISaPointBase TargetPoint = SaRtUtils.GetPoint()(this.TargetPointId);
            SaPointBase roll = new SaPointBase();
            roll.PointType = PointTypeEnum.Flow_RollbackTarget;
            roll.GeometryId = this.GeometryId;
            // int.Parse throws when PointId is not an integer string, so PointId must already hold
            // a numeric id before geometry is built.
            roll.Id = int.Parse(this.PointId);
            roll.SetGeom(this);
            roll.Exists = true;

            //Subroutine in which we do the work of the element.
            if (Mode == SaMode.Plot)
            {
                List<ISaLinkBase> MyLinks = new List<ISaLinkBase>();

                success = true;

                // The horizontal delta is multiplied by the side so that one parameter value
                // mirrors to the other side of the assembly. The elevation delta is used as
                // resolved. Both are resolved against this element's point id.
                Vector PointLayoutOffset = new Vector(
                                ConversionUtils.ParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset,
                                                                                           this.GetParentSubassembly(),
                                                                                           SaRtUtils.GetPoint(),
                                                                                           int.Parse(this.PointId),
                                                                                           side)) * SaRtUtils.GetSide()(),
                                ConversionUtils.ParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation,
                                                                                           this.GetParentSubassembly(),
                                                                                           SaRtUtils.GetPoint(),
                                                                                           int.Parse(this.PointId),
                                                                                           side)));

                // The marker sits at the target point moved by the layout offset, not at the
                // reference point.
                roll.FromPoint(TargetPoint.ToPoint() + PointLayoutOffset);

                MyPoints.Add(roll);

                // This link runs from the reference point to the marker and carries the parabola
                // midpoints. It takes its codes from the parent subassembly's
                // PointExtensionLinkCode and has id -1.
                SaLinkBase link = new SaLinkBase();
                link.P0 = Origin;
                link.P1 = roll;
                link.Codes = this.GetParentSubassembly().PointExtensionLinkCode;
                link.Id = -1;
                link.GeometryId = this.GeometryId;
                link.LinkType = LinkTypeEnum.Rollback;

                // The horizontal span is split into NumSegs equal steps. For example, origin
                // offset 0, marker offset 10 and NumSegs "4" give an interval of 2.5.
                double interval = (roll.Offset - Origin.Offset) / ConversionUtils.ParseDouble(NumSegs);
                if (roll.Offset != Origin.Offset)
                {
                    List<ISaPointBase> MidPoints = new List<ISaPointBase>();

                    // With interval 2.5 the loop visits 2.5, 5 and 7.5, then stops at 10 because
                    // the remaining gap 0 is below 2.5. That gives three midpoints and four
                    // segments.
                    for (double Distance = Origin.Offset + interval; Math.Abs(roll.Offset - Distance) >= Math.Abs(interval); Distance = Distance + interval)
                    {
                        // Each midpoint lies on the parabola between origin and marker at the
                        // current offset. It gets id -1 and the parent's null point code, and is
                        // flagged as deferred.
                        Point PointOnParabola = GsaGeometryHelper.CalcPointOnParabola(Origin.ToPoint(), roll.ToPoint(), Distance);

                        ISaPointBase pt = new SaPointBase();
                        pt.FromPoint(PointOnParabola);
                        pt.Id = -1;
                        pt.GeometryId = this.GeometryId;
                        pt.Codes = GetParentSubassembly().GetNullPointCode();
                        pt.SetGeom(this);
                        pt.IsDeferred = true;
                        MidPoints.Add(pt);
                    }

                    MyPoints.AddRange(MidPoints);

                    link.AddMidpoints(MidPoints);
                    link.Exists = true;
                }
                else
                {
                    Points = null;

                    // When origin and marker share an offset, no midpoints are made, but the link
                    // is still added, marked as nonexistent.
                    link.Exists = false;
                }

                MyLinks.Add(link);

                // The extension link from the target point to the marker is only added when the
                // layout offset actually moves the marker away from the target.
                if (PointLayoutOffset.Length > 0)
                {
                    SaLinkBase baselink = new SaLinkBase();
                    baselink.P0 = TargetPoint;
                    baselink.P1 = roll;
                    baselink.Codes = this.GetParentSubassembly().FlowLinkCode;
                    baselink.Id = -1;
                    baselink.GeometryId = this.GeometryId;
                    baselink.LinkType = LinkTypeEnum.TargetPointExtensionLine;

                    MyLinks.Add(baselink);
                }

                Links = MyLinks;
            }
            else
            {
                //Update Target Process
                Links = null;

                // Needs the reference point resolved and the target point present and existing.
                // The target point's own parent subassembly, reached through its geometry, records
                // the id.
                if (RequestedPointExists && TargetPoint != null && TargetPoint.Exists)
                {
                    TargetPoint.GetGeom().GetParentSubassembly().SetNullifiedPathPoint(TargetPointId);
                }
                else
                {
                    roll.Exists = false;
                }
            }

            // In non-plot modes MyPoints is never filled, so an empty list is returned.
            Points = MyPoints;

            Shapes = null;

            // success is only set true in plot mode, so every other mode returns false.
            return success;
        }
        #endregion
    }
}
