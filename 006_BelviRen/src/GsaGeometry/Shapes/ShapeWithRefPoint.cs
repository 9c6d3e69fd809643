/*
 * Extends Shape so that, outside layout mode, the shape is produced only when its reference point
 * resolves at run time. GetGeometry repeats the base shape-building steps inside that gate rather
 * than calling the base method. When the point is undefined, Shapes is null and the method still
 * returns true. The label marks this variant with an asterisk after the single braces, and
 * GetMyRefPointIds reports RefPoint as the one dependency.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;

#endregion

namespace BelviRen.GsaGeometry.Shapes
{
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.ShapeWithRefPoint)]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.BasicEdition)]
    [Serializable()]
    public class ShapeWithRefPoint : Shape, IGeomWithRefPt, IGeomWithRefPoints
    {
        [Param("Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false)]
        public string RefPoint { get; set; }

        public ShapeWithRefPoint()
        {            
            RefPoint = "-1";
        } // end method

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.ShapeWithRefPoint;
        } // end method

        public override bool IsGetGeometryImplemented()
        {
            return true;
        } // end method              

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Points = null;
            Links = null;

            SaPointBase refPt = new SaPointBase();
            bool GeometryItemIsDefined = false;
            // Only the defined flag matters; the looked-up point is not kept.
            SaRtUtils.GetRefPoint()(RefPoint, out GeometryItemIsDefined);

            // In layout mode the shape is built without checking the reference point.
            if (GeometryItemIsDefined || Mode == Enumerations.SaMode.Layout)
            {
                SaShapeBase shape = new SaShapeBase();
                shape.GeometryId = this.GeometryId;
                shape.Id = int.Parse(this.ShapeId);
                shape.Codes = SaRtUtils.GetParamValue()(this.ShapeCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());

                // Parsed directly with int.Parse, as in Shape, so every comma-separated entry must
                // be a whole number.
                IEnumerable<int> LinkIds = (from lids in this.LinkIds.Split(",".ToCharArray()) select lids.Trim()).Select(lids => int.Parse(lids));

                // Links qualify only by coming from an earlier geometry item and being listed.
                IEnumerable<ISaLinkBase> myLinks = (from l in SaRtUtils.GetAllLinks()() where l.GeometryId < this.GeometryId where LinkIds.Contains(l.Id) select l);
                if (myLinks != null && myLinks.Count() > 0)
                {
                    shape.SetSaLinks(myLinks.ToList());
                }
                Shapes = new SaShapeBase[] { shape };
            } // end if
            else
            {
                // Points and Links were already set to null above, so all three outputs are null
                // here.
                Shapes = null;
            } // end if
            // Always true, whether or not a shape was produced.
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
                StringBuilder builder = new StringBuilder();
                builder.Append("{");
                builder.Append(ShapeId);
                // ShapeId "4" gives "{4}*".
                builder.Append("}*");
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

        #region Member IGeomWithRefPoint

        /// <summary>
        /// Returns a list of point ids required for reference-point geometry to be computed.
        /// </summary>
        /// <returns>The list of point ids required for reference-point geometry to be computed.</returns>
        public IEnumerable<string> GetMyRefPointIds()
        {
            return (new string[] { RefPoint });
        }

        #endregion
    } // end class
} // end namespace
