/*
 * Builds a flow case that adds one extra false-path point below the points made by CaseBase, and
 * labels the last two point IDs as the unknown-target and null-target outcomes. GetGeometry lets
 * the base build its points and then appends the extra point. In layout mode that point gets a
 * conditional link from the center link's bottom point. At run time it takes the place of the
 * base's last point only when the parent subassembly's baseline record has an entry at position 0.
 * GetMyPointIds and GetPointLabelText both treat the extra ID as one past the base's last ID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Markup.Primitives;
using System.Windows.Forms;
using System.Windows.Media.Media3D;
using System.Windows.Media.Animation;
using System.Windows.Ink;

//SaGraphicsExchange
using BelviRen;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry.Logical;
using BelviRen.Enumerations;
using BelviRen.Dialogs;

//AppUtils
using SybeTraAppUtils;
using SybeTraAppUtils.Runtime;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Reflection;

//Intellassembly
using TordaVel;

//UiAttributes
using SybeTraUiAttributes;

namespace BelviRen.GsaGeometry.Logical.Intellassembly
{
    /// <summary>
    /// Intellassembly Events
    /// </summary>
    [Serializable()]
    [GeometrySubcategory("Intellassembly")]
    [MinimumFeatureSet(FeatureSetEnum.UltimateEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IntellassemblyEvents)]
    public class IntellassemblyEvents : CaseBase
    {
        public IntellassemblyEvents()
        {

        }

        //geometry type code
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntellassemblyEvents;
        }

        //build geometry
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            //establish origin
            CachedOrigin = SaRtUtils.GetRefPoint().Invoke(RefPoint, out CachedOriginExists);
            NumExtraDefaultPoints = 1;

            bool retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            //create the extra false path point
            SaPointBase pWrap = new SaPointBase();
            // Last() needs the base to return at least one point. The new ID is one past the last
            // point's ID, matching the ID that GetMyPointIds adds; for example, last ID 5 gives 6.
            pWrap.Id = Points.Last().Id + 1;
            pWrap.GeometryId = GeometryId;
            pWrap.FromPoint(Points.Last().ToPoint());
            // Placed a distance of vertSep straight below the base's last point.
            pWrap.Translate(new Vector(0, -vertSep));
            pWrap.PointType = PointTypeEnum.Flow_FalsePath;
            pWrap.SetGeom(this);

            if (Mode == SaMode.Layout)
            {
                //create conditional link to the extra point
                if (Links != null)
                {
                    SaLinkBase LwrapLink = new SaLinkBase();
                    LwrapLink = new SaLinkBase();
                    LwrapLink.GeometryId = GeometryId;
                    LwrapLink.Id = -1;
                    // The conditional branch starts at the bottom of the center link, ends at the
                    // false-path point and carries the parent subassembly's flow link code.
                    LwrapLink.P0 = BottomPointOnCenterLink;
                    LwrapLink.P1 = pWrap;
                    LwrapLink.LinkType = LinkTypeEnum.Conditional;
                    LwrapLink.Codes = GetParentSubassembly().FlowLinkCode;
                    Links = Links.Union(new ISaLinkBase[] { LwrapLink });
                }

                // In layout mode the extra point is hidden when the reference origin was not
                // found, unless the host is SaS.
                if (!CachedOriginExists && !SaRtUtils.GetHostIsSaS().Invoke())
                {
                    pWrap.Exists = false;
                }
            }
            else
            {
                // At run time the false path is shown only if the base's last point exists and the
                // baseline record has an entry at position 0; the false path then replaces that
                // point, which is hidden. In every other case the false path stays hidden and the
                // last point is left as it is.
                if (Points.Last().Exists)
                {
                    //get baseline record
                    BaselineRecord rBlRec = this.GetParentSubassembly().GetIntellassemblyBaselineRecord();

                    if ((rBlRec != null) && (rBlRec.Peek(0) != null))
                    {
                        pWrap.Exists = true;
                        Points.Last().Exists = false;
                    }
                    else
                    {
                        pWrap.Exists = false;
                    }
                }
                else
                {
                    pWrap.Exists = false;
                }
            }

            // The point is appended in both modes; its Exists flag decides whether it shows.
            Points = Points.Union(new ISaPointBase[] { pWrap });

            return retVal;
        }

        //label text
        public override List<string> GetMyPointIds()
        {
            List<string> GetMyPtIDs = base.GetMyPointIds();

            int IDidx = -1;
            // If the last ID is not an integer, TryParse leaves IDidx at 0, so the added ID is
            // "1". With IDs 1, 2, 3 the list becomes 1, 2, 3, 4.
            int.TryParse(GetMyPtIDs.Last(), out IDidx);
            GetMyPtIDs.Add((IDidx + 1).ToString());

            return GetMyPtIDs;
        }

        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string retText = string.Empty;

            List<string> GetMyPtIDs = GetMyPointIds();

            // With IDs 1 to 4, ID 4 (the added point) reads "4) Target is Unknown" and ID 3 reads
            // "3) Target is NULL". All other IDs use the base label. ElementAt(Count - 2) needs at
            // least two IDs, so the base must supply at least one.
            if (Id == GetMyPtIDs.Last())
            {
                retText = string.Format("{0}) Target is Unknown", Id);
            }
            else if (Id == GetMyPtIDs.ElementAt(GetMyPtIDs.Count() - 2))
            {
                retText = string.Format("{0}) Target is NULL", Id);
            }
            else
            {
                retText = base.GetPointLabelText(Id, GetPointCodesMethod);
            }

            return retText;
        }
    }
}
