/*
 * Produces a single point at the reference point whose existence is the inverse of whether that
 * reference point was found, so later steps can depend on the negated condition. In layout mode
 * the point is shifted by the layout deltas and, if it moved, tied back to the reference with an
 * extension link. The inversion is applied outside layout mode, and inside it only when
 * ApplyInLayoutMode is yes.
 */
using System;
using System.Collections.Generic;

using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

using BelviRen.SaGeometryBase;


namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Flow Control")]
    [GeometryTypeCode(GeometryTypeCodeEnum.Not)]
    public class Not : SinglePointFlowBase,ITerminatesTraceForward
    {
        public Not()
        {
            // With the default "No", this step leaves the new point's existence unset in layout
            // mode.
            ApplyInLayoutMode = "No";            
        }


        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        #region Overrides

        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {

            bool blnFoundReferencePointPoint = false;

            ISaPointBase RefPt = SaRtUtils.GetRefPoint()(RefPoint,out blnFoundReferencePointPoint);

            SaPointBase NewPt = new SaPointBase();
            // PointId must be numeric here; it is the single id this step owns through
            // SinglePointFlowBase.
            NewPt.Id = int.Parse(PointId);
            NewPt.SetGeom(this);

            NewPt.GeometryId = this.GeometryId;
            NewPt.FromPoint(RefPt.ToPoint());

            double dblSide = SaRtUtils.GetSide()();

            //Adjust NewPt's location
            ///
            Links = null;

            if (Mode == SaMode.Layout)
            {
                double dblOff  = 0.0;
                double dblElev = 0.0;

                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide), out dblOff);
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide), out dblElev);
                                
                // The offset delta is scaled by the side factor, so it mirrors on the other side.
                // Values that don't parse stay at 0.
                System.Windows.Vector NewDeltaVector = new System.Windows.Vector(dblSide * dblOff, dblElev);

                // For example, side -1, offset 2 and elevation 0.5 give a delta of (-2, 0.5).
                NewPt.FromPoint(NewPt.ToPoint() + NewDeltaVector);
                

                // A link is added only when the point actually moved; with zero deltas, Links
                // stays null.
                if (NewDeltaVector.Length > 0.0)
                {
                    SaLinkBase NewLink   = new SaLinkBase();
                    NewLink.Id           = -1;
                    NewLink.LinkType     = LinkTypeEnum.TargetPointExtensionLine;
                    NewLink.GeometryId   = this.GeometryId;
                    NewLink.P0           = RefPt;
                    NewLink.P1           = NewPt;

                    Links = (new ISaLinkBase[] { NewLink });

                }




            }

            // Exists is true exactly when the reference point was not found, and the SaS
            // calculation flag is the inverse of the reference point's.
            if ((Mode != SaMode.Layout) ||
                (ApplyInLayoutMode.ToLower().StartsWith("y")))
            {
                NewPt.Exists = !(blnFoundReferencePointPoint);
                NewPt.SetActualExistsForCalcInSaS(!RefPt.ActualExistsForCalcInSaS());
            }

            Points = (new ISaPointBase[] { NewPt });

            Shapes = null;

            // Always reports success, even when the reference point was not found.
            return true;

        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override string ExtendedLabelText()
        {
            // For example, "Not[3]", which GetPointLabelText appends after "(id)".
            return String.Format("Not[{0}]", RefPoint);
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Not;
        }

        #endregion


    }
}
