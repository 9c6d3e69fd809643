/*
 * Adds a reference-point gate to ShapeFromValidLinks and supplies string extension methods for
 * matching comma-separated code lists. Outside layout mode the shape is produced only when
 * RefPoint resolves through the runtime utilities. Otherwise every output is null and the method
 * still reports success. In layout mode the base shape is always built. GetMyRefPointIds exposes
 * the one reference point this item depends on, and the label adds an asterisk after the doubled
 * braces. CodeUtilities answers whether any code of a geometry item appears among a set of target
 * codes.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometry;
using BelviRen.SaGeometryBase;

#endregion

namespace BelviRen.GsaGeometry
{
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.ShapeFromValidLinksWithRefPoint)]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.StandardEdition)]
    [Serializable()]
    public class ShapeFromValidLinksWithRefPoint : ShapeFromValidLinks, IGeomWithRefPt, IGeomWithRefPoints
    {
        [Param("Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false)]
        public string RefPoint { get; set; }

        public ShapeFromValidLinksWithRefPoint()
        {            
            RefPoint = "-1";
        } // end method

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.ShapeFromValidLinksWithRefPoint;
        } // end method

        public override bool IsGetGeometryImplemented()
        {
            return true;
        } // end method

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool GetGeometry = true;
            SaPointBase refPt = new SaPointBase();
            bool GeometryItemIsDefined = false;
            // Only the defined flag is used; the looked-up point itself is not kept.
            SaRtUtils.GetRefPoint()(RefPoint, out GeometryItemIsDefined);

            // Layout mode skips the check, so in layout the base shape is always built.
            if (GeometryItemIsDefined || Mode == Enumerations.SaMode.Layout)
            {
                GetGeometry = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            }
            else
            {
                Points = null;
                Links = null;
                Shapes = null;
            } // end if
            // Stays true when the reference point is undefined, so callers see success with null
            // outputs.
            return GetGeometry;
        }

        public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string GetShapeLabelText = string.Empty;
            if (Id == ShapeId)
            {
                System.Text.StringBuilder builder = new System.Text.StringBuilder();
                // ShapeId "2" gives "{{2}}*"; the asterisk sets this variant's label apart from
                // ShapeFromValidLinks.
                builder = builder.Append("{{" + ShapeId + "}}*");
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

        public IEnumerable<string> GetMyRefPointIds()
        {
            // Returns exactly one id, the raw RefPoint string, even while it still holds its
            // default "-1".
            return (new string[] { RefPoint });
        }

        #endregion
    } // end class

} // end namespace

namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// Both overloads return true as soon as one trimmed code of the item equals one target code.
    /// The comparison is exact and case-sensitive, because List.Contains uses default string
    /// equality.
    /// </summary>
    public static class CodeUtilities
    {
        public static bool ValidateCodes(this string geomItemCodes, IEnumerable<string> TargetCodes)
        {
            bool PointIsValid = false;
            // A null target list is treated as empty, which makes the result false.
            List<string> PermissiblePointCodes = (TargetCodes ?? (new string[] { })).ToList();
            // Split always yields at least one entry, so an empty item code string becomes one
            // empty code.
            IEnumerable<string> MyPointCodes = (from s in geomItemCodes.Split(",".ToCharArray()) select s.Trim()).ToArray();
            if ((PermissiblePointCodes.Count > 0) && MyPointCodes.Count() > 0)
            {
                foreach (string pt_cd in MyPointCodes)
                {
                    // Example: item codes "Top, Datum" against targets ["Datum"] match on the
                    // second code, and the loop stops there.
                    if (PermissiblePointCodes.Contains(pt_cd))
                    {
                        PointIsValid = true;
                        break;
                    } // end if
                } // end foreach
            } // end if
            return PointIsValid;
        } // end method

        public static bool ValidateCodes(this string geomItemCodes, string TargetCodes)
        {
            bool PointIsValid = false;
            // The target string is split and trimmed the same way as the item codes, so "A, B"
            // gives A and B.
            List<string> PermissiblePointCodes = (from s in TargetCodes.Split(",".ToCharArray()) select s.Trim()).ToList();            
            IEnumerable<string> MyPointCodes = (from s in geomItemCodes.Split(",".ToCharArray()) select s.Trim()).ToArray();
            if ((PermissiblePointCodes.Count > 0) && MyPointCodes.Count() > 0)
            {
                foreach (string pt_cd in MyPointCodes)
                {
                    if (PermissiblePointCodes.Contains(pt_cd))
                    {
                        PointIsValid = true;
                        break;
                    } // end if
                } // end foreach
            } // end if
            return PointIsValid;
        } // end method        
    } // end class
} // end namespace
