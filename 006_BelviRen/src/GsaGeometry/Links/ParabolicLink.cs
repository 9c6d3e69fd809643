/*
 * Builds one link between a start and an end reference point and splits it into deferred midpoints
 * that follow a parabola. Both ends are resolved through the runtime utilities; the span between
 * their offsets is cut into NumSegs equal horizontal steps, and each step's point comes from
 * GsaGeometryHelper.CalcPointOnParabola using both end points. The link is marked as existing only
 * in AutoDesign mode or when both references resolve, and only when the two offsets differ. One
 * link is always returned, with no shapes.
 */
using System;
using System.Collections.Generic;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using BelviRen.Properties;
using Point = System.Windows.Point;

namespace BelviRen.GsaGeometry.Links
{
    [MinimumFeatureSet(global::BelviRen.Enumerations.FeatureSetEnum.BasicEdition), GeometrySubcategory("Curved"), GeometryTypeCode(global::BelviRen.Enumerations.GeometryTypeCodeEnum.ParabolicLink), global::System.Serializable()]
    public class ParabolicLink : LinkBase, IRequiresSetDefaultValuesInEditor
    {
       

        public ParabolicLink()
            : base()
        {
            // The constructor default is 16 segments; editor-created instances get the configured
            // tessellation count through SetDefaultValues instead.
            NumSegs = "16";
        }

        public void SetDefaultValues()
        {
            NumSegs = Settings.Default.CurveLinkTessNumDivisions.ToString();
        }

        [Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
        public string NumSegs { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ParabolicLink;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<SaGeometryBase.ISaPointBase> Points,
                                         out IEnumerable<SaGeometryBase.ISaLinkBase> Links, out IEnumerable<SaGeometryBase.ISaShapeBase> Shapes)
        {
            // The side factor is passed to parameter evaluation so that link codes can depend on
            // which side the geometry is on.
            double side = SaRtUtils.GetSide()();

            List<SaGeometryBase.ISaPointBase> deferredPoints = new List<SaGeometryBase.ISaPointBase>();

            bool bValidStart = false;
            bool bValidEnd = false;
            SaGeometryBase.ISaPointBase StartPoint = SaRtUtils.GetRefPoint()(StartPointId, out bValidStart);
            SaGeometryBase.ISaPointBase EndPoint = SaRtUtils.GetRefPoint()(EndPointId, out bValidEnd);
            
            SaGeometryBase.SaLinkBase newLink = new SaGeometryBase.SaLinkBase();

            
            newLink.P0 = StartPoint;
            newLink.P1 = EndPoint;
            newLink.Codes = SaRtUtils.GetParamValue()(LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), -1, side);
            // LinkId must parse as an integer, or int.Parse throws a FormatException.
            newLink.Id = int.Parse(this.LinkId);
            newLink.GeometryId = this.GeometryId;            

            if (Mode == Enumerations.SaMode.AutoDesign || (bValidStart && bValidEnd))
            {
                // Horizontal step between midpoints; for a start offset of 0, an end offset of 8
                // and NumSegs "16", delta is 0.5.
                double delta =
                    (EndPoint.Offset - StartPoint.Offset) /
                    ConversionUtils.ParseDouble(NumSegs);

                // When both ends share one offset there is no horizontal span, so the link is
                // marked as not existing and no points are produced.
                if((EndPoint.Offset - StartPoint.Offset) != 0)
                {
                    // The loop stops if delta is infinite (NumSegs "0"), if delta points away from
                    // the end (a negative count), or once less than one step remains, which keeps
                    // the end point from being emitted again; with exact steps, 0 to 8 in 0.5
                    // steps gives the 15 offsets 0.5 to 7.5.
                    for (double offset = StartPoint.Offset + delta;
                         !double.IsInfinity(delta) && delta * (EndPoint.Offset - StartPoint.Offset) > 0 &&
                         Math.Abs(EndPoint.Offset - offset) >= Math.Abs(delta);
                         offset = offset + delta)
                    {
                        // Each midpoint's position comes from the helper, given both end points
                        // and the current offset.
                        var p = GsaGeometryHelper.CalcPointOnParabola(StartPoint.ToPoint(),
                                                                                      EndPoint.ToPoint(), offset);


                        SaGeometryBase.ISaPointBase newPoint = new SaGeometryBase.SaPointBase();
                        newPoint.FromPoint(p);
                        // Generated midpoints get Id -1 and empty codes, and SetGeom ties each one
                        // back to this link geometry.
                        newPoint.Id = -1;

                        newPoint.GeometryId = GeometryId;
                        newPoint.Codes = string.Empty;

                        newPoint.SetGeom(this);
                        newPoint.IsDeferred = true;

                        deferredPoints.Add(newPoint);
                    }

                    // Midpoints go in from the start side toward the end, and the same list is
                    // returned as the Points output.
                    newLink.AddMidpoints(deferredPoints);

                    Points = deferredPoints;

                    newLink.Exists = true;
                }
                else
                {
                    Points = null;
                    newLink.Exists = false;
                }
                                

            }
            else
            {
                Points = null;
                newLink.Exists = false;
                
            }

            // The link is returned even when it is marked as not existing, and the method reports
            // true in every branch.
            Links = new[] { newLink };

            Shapes = null;
            return true;
        }
    }
}
