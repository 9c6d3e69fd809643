/*
 * Defines the basic shape geometry item: an id, a code list and a comma-separated list of the link
 * ids the shape is made from. GetGeometry turns these into one run-time SaShapeBase tied to
 * matching links from earlier geometry items. GetShapeLayoutGeometry gathers the points of the
 * listed links through a caller-supplied delegate. The id methods let callers read, renumber or
 * reseed ShapeId. Subclasses override GetGeometry and the label to add link filtering or a
 * reference-point gate.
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
using BelviRen.SaGeometryBase;

#endregion

namespace BelviRen.GsaGeometry.Shapes
{
    [GeometrySubcategory("Shapes")]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.Shape)]
    [Serializable()]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.BasicEdition)]
    public class Shape : ShapeGeometryBase
    {
        /// <summary>
        /// Stored as text; GetGeometry parses it with int.Parse, and OffsetShapeIds leaves it alone
        /// when it is not numeric.
        /// </summary>
        [Param("Shape Id", ParamAttribute.ParamTypeEnum.ShapeId,true,Category="_Identity")]
        public string ShapeId { get; set; }

        [Param("Shape Codes", ParamAttribute.ParamTypeEnum.CodeList,false,Category="Codes")]
        public string ShapeCodes { get; set; }

        [Param("Link Ids", ParamAttribute.ParamTypeEnum.LinkIdList,false,Category="_References")]
        public string LinkIds { get; set; }


        public Shape()
        {
            ShapeId = "-1";
            LinkIds = String.Empty;
            ShapeCodes = String.Empty;
        } // end method

        public override string GetDefaultCodesList()
        {
            // Returned raw, not resolved through GetParamValue.
            return ShapeCodes;
        } // end method

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string GetShapeLabelText = string.Empty;
            // Any other id gets an empty string, so only this shape's own id gets a label.
            if (Id == ShapeId)
            {
                System.Text.StringBuilder builder = new System.Text.StringBuilder();
                // Single braces here; ShapeFromValidLinks uses doubled braces, and the
                // reference-point variants add an asterisk.
                builder = builder.Append("{" + ShapeId + "}");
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

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.Shape;
        } // end method

        public Point[] GetShapeLayoutGeometry(GsaGeometryHelper.GetLinkGeometryDelegate GetLinkGeometryMethod)
        {
            List<Point> points = new List<Point>();
            // Ids reach the delegate as trimmed strings, and an empty LinkIds still yields one
            // empty id.
            foreach (string lnkId in LinkIds.Split(",".ToCharArray()).Select(s => s.Trim()))
            {
                Point[] lnkGeom = null;
                // A link whose lookup throws or returns null is skipped, so the result holds only
                // the points of links that resolved, in list order.
                try
                {
                    lnkGeom = GetLinkGeometryMethod(lnkId);
                }
                catch (Exception )
                {
                    lnkGeom = null;
                }
                if (lnkGeom != null)
                {
                    points.AddRange(lnkGeom);
                }
            }
            return points.ToArray();
        }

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
            shape.Id = int.Parse(this.ShapeId);
            shape.Codes = SaRtUtils.GetParamValue()(this.ShapeCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());
            // Unlike ShapeFromValidLinks, the link id text is parsed directly, not resolved
            // through GetParamValue, and blank entries are not removed. The query is lazy, so
            // parsing runs again on each Contains test below.
            IEnumerable<int> LinkIds = (from lids in this.LinkIds.Split(",".ToCharArray()) select lids.Trim()).Select(lids => int.Parse(lids));
            // Only links from geometry items with a lower GeometryId are considered; no stale,
            // length or existence checks apply here.
            IEnumerable<ISaLinkBase> myLinks = (from l in SaRtUtils.GetAllLinks()() where l.GeometryId < this.GeometryId where LinkIds.Contains(l.Id) select l);
            if (myLinks != null && myLinks.Count() > 0)
            {
                shape.SetSaLinks(myLinks.ToList());
            }
            Shapes = new SaShapeBase[] { shape };
            return true;
        }

        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            int shpId = -1;
            // Example: ShapeId "5" with Offset 2 and StartAt 4 becomes "7", while "3" or a
            // non-numeric id stays unchanged.
            if (int.TryParse(ShapeId, out shpId) && (shpId >= StartAt))
            {
                shpId += Offset;
                ShapeId = shpId.ToString();
            }
        }

        public override List<string> GetMyShapeIds()
        {
            return (new string[] { ShapeId }).ToList();
        }

        public override void SetMyShapeIds(int seed)
        {
            // Overwrites ShapeId with the seed no matter what it held before.
            ShapeId = (seed).ToString();
        }

    } // end class

} // end namespace
