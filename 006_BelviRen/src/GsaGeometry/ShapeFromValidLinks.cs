/*
 * Builds a single run-time shape from only those referenced links that are usable at that moment,
 * taking a different link id list in layout mode than in other modes. GetGeometry resolves the
 * shape id, codes and link id list through the runtime utilities and filters all links generated
 * so far. It attaches the survivors to one SaShapeBase; points and links are never output. The
 * label text brackets the shape id in double braces to set this shape apart from a plain Shape.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Xml.Serialization;
using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Shapes;
using BelviRen.SaGeometryBase;

#endregion

namespace BelviRen.GsaGeometry
{
    [Serializable()]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.ShapeFromValidLinks)]
    public class ShapeFromValidLinks : Shape
    {
        /// <summary>
        /// Used in place of the inherited LinkIds only when GetGeometry runs in layout mode.
        /// </summary>
        [Param("Layout Mode Link Ids", ParamAttribute.ParamTypeEnum.LinkIdList, false, Category = "_References")]
        public string LayoutModeLinkIds { get; set; }

        public ShapeFromValidLinks()
        {
            LayoutModeLinkIds = string.Empty;
        } // end method

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.ShapeFromValidLinks;
        } // end method

        public override bool IsGetGeometryImplemented()
        {
            return true;
        } // end method

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Points = null;
            Links = null;
            SaShapeBase shape = new SaShapeBase();
            shape.GeometryId = this.GeometryId;
            // int.Parse throws if ShapeId is not a whole number.
            shape.Id = int.Parse(this.ShapeId);
            shape.Codes = SaRtUtils.GetParamValue()(this.ShapeCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());

            IEnumerable<int> LinkIds = null;
            if (Mode == Enumerations.SaMode.Layout)
            {
                string lyoutLnkIds = SaRtUtils.GetParamValue()(this.LayoutModeLinkIds, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());
                // Example: a resolved value "3, 5,,7" becomes the ids 3, 5 and 7, because blank
                // entries are dropped before parsing. Parallel evaluation may reorder the ids,
                // which does not matter because they are only tested with Contains.
                LinkIds = (from lids in lyoutLnkIds.Split(",".ToCharArray()).AsParallel() select lids.Trim()).Where(lid => lid != string.Empty).Select(lids => int.Parse(lids)).ToArray();
            }
            else
            {
                string lnkIds = SaRtUtils.GetParamValue()(this.LinkIds, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());
                LinkIds = (from lids in lnkIds.Split(",".ToCharArray()).AsParallel() select lids.Trim()).Where(lid => lid != string.Empty).Select(lids => int.Parse(lids)).ToArray();
            }

            // A link survives only if it comes from an earlier geometry item (lower GeometryId),
            // is not stale, is listed, has positive length, has both endpoints and exists.
            List<ISaLinkBase> myLinks = (from l in SaRtUtils.GetAllLinks()().AsParallel() where l.GeometryId < this.GeometryId where !(l.IsStale) where LinkIds.Contains(l.Id) where l.Length() > 0.0D where l.LinkEndpointsExist() where l.Exists select l).ToList();
            if (myLinks != null && myLinks.Count() > 0)
            {
                // When no link survives, the shape is still returned, just without links.
                shape.SetSaLinks(myLinks);
            }
            Shapes = new SaShapeBase[] { shape };
            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string GetShapeLabelText = string.Empty;
            if (Id == ShapeId)
            {
                System.Text.StringBuilder builder = new System.Text.StringBuilder();
                // This is plain concatenation, not a format string, so both braces appear
                // literally: ShapeId "2" gives "{{2}}".
                builder = builder.Append("{{" + ShapeId + "}}");
                if (ShapeCodes.Trim() != String.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(ShapeCodes, GetParentSubassembly(), null, GetPointCodesMethod);
                    builder = builder.Append(" Codes: " + codes);
                } // end if
                GetShapeLabelText = builder.ToString();
                builder.Length = 0;
                builder = null;
            } // end if
            return GetShapeLabelText;
        }
    } // end class

} // end namespace
