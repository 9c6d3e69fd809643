using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Xml.Linq;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// Point placed at a given horizontal offset change from the reference point along an angle.
    /// </summary>
    [
     Serializable(), MinimumFeatureSet(FeatureSetEnum.StandardEdition),
    GeometryTypeCode(GeometryTypeCodeEnum.AngleDeltaOffset)]
    public class AngleDeltaOffset:AngleBase
    {
        public AngleDeltaOffset()
        {
            this.DeltaOffset = "0.0";
            this.OffsetTarget = string.Empty;
        }

            [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category="Geometry")]
            public string DeltaOffset { get; set; }

            [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category="Target Parameters")]
            public string OffsetTarget { get; set; }
            
            public override bool IsGetGeometryImplemented()
            {
                return true;
            }

            public override IEnumerable<string> FindErrors()
            {
                List<string> que = new List<string>();

                var baseErrors = base.FindErrors();
                if (this.DeltaOffset.Trim() == string.Empty)
                {
                    que.Add(Properties.Resources.MissingDeltaOffsetValue);
                }
                else if (!(this.DeltaOffset.Trim().StartsWith(@"\\")))
                {
                    double valDeltaOffset = double.NaN;

                    if (!ConversionUtils.TryParseDouble(this.DeltaOffset.Trim(), out valDeltaOffset))
                    {
                        que.Add(Properties.Resources.InvalidDeltaOffsetValue);
                    }
                }

                if (baseErrors != null)
                {
                    if (baseErrors.Count() > 0)
                    {
                        que.AddRange(baseErrors);
                    }
                }
                

                return que.AsEnumerable();


            }
            public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
                out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links,
                out IEnumerable<ISaShapeBase> Shapes)
            {
                double CDQM_OffsetOffSideMirror = SaRtUtils.GetSide().Invoke();

                double dblDeltaOffset = 0.0;
                ConversionUtils.TryParseDouble(
                    SaRtUtils.GetParamValue().Invoke(this.DeltaOffset, this.GetParentSubassembly(), 
                        SaRtUtils.GetPoint(), int.Parse(this.RefPoint), CDQM_OffsetOffSideMirror), out dblDeltaOffset);


                bool blnRefPtExists = false;
                var RefPt = SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out blnRefPtExists);
                double dblAngle = 0.0;
                ConversionUtils.TryParseDouble(
                    SaRtUtils.GetParamValue().Invoke(this.Angle, this.GetParentSubassembly(), 
                        SaRtUtils.GetPoint(), int.Parse(this.RefPoint),CDQM_OffsetOffSideMirror), out dblAngle);
                dblAngle = dblAngle*CDQM_OffsetOffSideMirror; // fixes mirror issue
                //
                dblDeltaOffset = dblDeltaOffset * CDQM_OffsetOffSideMirror;
                //

                if (Mode != SaMode.Layout)
                {
                    // testing for overriding the delta offset to create a back slope
                    //    useful for island ponds, etc.
                    if (blnRefPtExists)
                    {
                        string strOverrideTarget =
                            SaRtUtils.GetParamValue().Invoke(this.OffsetTarget,
                                this.GetParentSubassembly(),
                                SaRtUtils.GetPoint(),
                                int.Parse(RefPoint),
                                CDQM_OffsetOffSideMirror);
                        
                        if (strOverrideTarget.Trim() != string.Empty)
                        {

                            double dblOverrideTarget = 0.0;
                        
                            if (ConversionUtils.TryParseDouble(strOverrideTarget, out dblOverrideTarget))
                            {
                                // we can override the Intercept Offset target to calculate the DeltaOffset
                                // effectivel moving the offset used for the back slope calc.
                                dblDeltaOffset =  CDQM_OffsetOffSideMirror*dblOverrideTarget-RefPt.Offset;
                            }
                        }
                    }
                    

                }

                Point tmpPt;
                // When the reference is missing, the point is placed at the origin, except in SaS
                // layout.
                if (!blnRefPtExists && (Mode != SaMode.Layout || !SaRtUtils.GetHostIsSaS().Invoke()))
                {
                    // don't calc a non-existing point
                    // unless laying out in SaS
                    tmpPt = new Point();

                }
                else
                {
                    tmpPt = CalcAngleDeltaOffset(RefPt.ToPoint(), dblAngle, dblDeltaOffset);
                }

                var Pt = tmpPt;
                var point = new SaPointBase();
                point.Offset = Pt.X;
                point.Elevation = Pt.Y;
                point.Id = int.Parse(this.PointId);
                point.GeometryId = this.GeometryId;
                point.Codes = SaRtUtils.GetParamValue().Invoke(this.PointCodes, 
                    this.GetParentSubassembly(), 
                    SaRtUtils.GetPoint(), 
                    int.Parse(this.RefPoint), CDQM_OffsetOffSideMirror);

                point.SetGeom(this);
                
                // the critical fix for eval errors when we have FlowToPoints and other Flow Features
                // that rely on the point existence value...must be set correctly or SaS will crash because
                //    the surface feature uses the Exist property for Links
                //    (possibly more but confirmed this at least...)
                point.Exists = blnRefPtExists;
                // only fix if we are in Layout mode and SaS host...
                //   otherwise we need the values to be 'real' as
                //   just assigned above.
                if (Mode == SaMode.Layout && SaRtUtils.GetHostIsSaS().Invoke())
                {
                    point.Exists = true;
                    point.SetActualExistsForCalcInSaS(blnRefPtExists); // for compatibility with 
                    //SaS - since Layout point must always exist IN SaS...we track our actual value 
                    // using this property for use in Logical subassemblies...
                }

                Points = new ISaPointBase[] { point};
                Links = null;
                Shapes = null;

                return true;


            }
            protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
            {
                return GeometryTypeCodeEnum.AngleDeltaOffset;
            }
    }
}
