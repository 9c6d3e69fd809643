/*
 * Places a text note as one virtual construction point, shifted from its reference point by layout
 * deltas, and exposes its text as a display-name suffix and a label. GetGeometry emits that point
 * only while an assembly is being created in a host for which GetHostIsSaS returns true, and it
 * never produces links or shapes.
 */
using System;
using System.Collections.Generic;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometrySubcategory("Misc")]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.Comment)]
    public class Comment : SingleVirtualPointFlowBase
    {
        public Comment()
        {
            // Text starts empty rather than null, so GetDisplayName and GetNonGeometryLabelText
            // return a usable string for a new comment.
            this.Text = string.Empty;
        }

        [Param("Text", ParamAttribute.ParamTypeEnum.GenericString, Category = "Misc")]
        public string Text { get; set; }

        protected override string GetDisplayName()
        {
            // Appends the note text after the base name, so a Text of Check yields the base name
            // followed by ": Check".
            return string.Format("{0}: {1}", base.GetDisplayName(), this.Text);
        }
        
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Comment;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var success = true;

            // Outside assembly creation, or when the host check fails, no point is produced, but
            // the call still reports success.
            if ((Mode == SaMode.AssemblyCreation) && SaRtUtils.GetHostIsSaS()())
            {
                bool chainbroken = false;
                var CommentRef = SaRtUtils.GetRefPoint()(this.RefPoint,out chainbroken);

                var point = new SaPointBase();
                var side = SaRtUtils.GetSide()();
                var dOffset = 0.0;
                var dElevation = 0.0;

                // Both deltas are resolved for the reference point and the side, then parsed;
                // RefPoint must hold an integer, or int.Parse throws.
                SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out dOffset);
                SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out dElevation);
                // Only the offset delta is scaled by side, so a side of -1 mirrors the note
                // horizontally. Example: ref offset 2, delta 0.5, side -1 gives 1.5.
                point.Offset = CommentRef.Offset + side * dOffset;
                point.Elevation = CommentRef.Elevation + dElevation;

                // The note point is virtual with Id -1 and is tagged with this geometry and its
                // GeometryId so it can be traced back to the comment.
                point.IsVirtual = true;
                point.Id = -1;

                point.SetGeom(this);
                point.GeometryId = this.GeometryId;

                point.PointType = PointTypeEnum.ConstructionPoint;

                Points = new ISaPointBase[] { point };
            }
            else
            {
                // Links and Shapes are null on every path, and Points is null too whenever no note
                // is drawn.
                Points = null;
            }

            Links = null;
            Shapes = null;
            return success;
        }

        public override string GetNonGeometryLabelText()
        {
            return this.Text;
        }
    }
}
