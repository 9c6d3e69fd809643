/*
 * Models a daylight geometry that owns, besides its inherited point, a cut point, a fill point, a
 * cut link and a fill link, each with its own id and code list. The ids start unset and are handed
 * out in order from a seed by SetMyPointIds and SetMyLinkIds, and shifted by the Offset methods.
 * GetMyPointIds and GetMyLinkIds report them back. The label methods turn any of these ids into
 * display text. CalcDaylight is the shared step for subclasses: it shoots a slope from a hinge
 * point at the target surface and classifies the hit as cut, fill or flat.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Windows.Media.Media3D;
using System.Windows;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometrySubcategory("Daylight")]
    public abstract class DaylightBase : PointSlopeGeometryBase, IHasConditionalBranches
    {
        /// <summary>
        /// Text properties start as empty strings so the Trim calls in FindErrors and the label
        /// methods never see null. Ids start at "-1", and any Offset call with StartAt of 0 or more
        /// leaves them unchanged, because -1 is below StartAt.
        /// </summary>
        public DaylightBase()
            : base()
        {
            this.TargetSurface = string.Empty;
            this.CutPointId = "-1";
            this.CutPointCodes = string.Empty;
            this.FillPointId = "-1";
            this.FillPointCodes = string.Empty;
            this.CutLinkId = "-1";
            this.CutLinkCodes = string.Empty;
            this.FillLinkId = "-1";
            this.FillLinkCodes = string.Empty;
        }

        public override bool AllowAddLink()
        {
            return false; // the daylight points take care of the links
        }

        /// <summary>
        /// This class's own errors come first, then the base class errors are appended. An empty
        /// result means the geometry has no errors.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> ReturnVal = new List<string>();
            IEnumerable<string> CommonPointLinkErrors = base.FindErrors();

            if (this.TargetSurface.Trim() == string.Empty)
            {
                ReturnVal.Add(BelviRen.Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }

            // The check runs on upper-cased text, so two backslashes followed by MOD[ are caught
            // in any letter case.
            if (this.TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))
            {
                ReturnVal.Add(BelviRen.Properties.Resources.TargetSurfaceNoModifier);
            }

            if (CommonPointLinkErrors != null && CommonPointLinkErrors.Count() > 0)
            {
                ReturnVal.AddRange(CommonPointLinkErrors);
            }

            return ReturnVal;
        }

        /// <summary>
        /// This surface name is what CalcDaylight passes to the intersection delegate.
        /// </summary>
        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        [Param("Cut Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string CutPointId { get; set; }

        [Param("Cut Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string CutPointCodes { get; set; }

        [Param("Fill Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string FillPointId { get; set; }

        [Param("Fill Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string FillPointCodes { get; set; }

        [Param("Cut Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string CutLinkId { get; set; }

        [Param("Cut Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string CutLinkCodes { get; set; }

        [Param("Fill Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string FillLinkId { get; set; }

        [Param("Fill Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string FillLinkCodes { get; set; }



        /// <summary>
        /// Only the inherited PointId and PointCodes are renamed. The method returns true only when
        /// a new name was set, and for every other property the out value stays empty.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;

            if (propertyName == "PointId")
            {
                NewDisplayName = "Daylight Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Daylight Point Codes";
            }
            return NewDisplayName != string.Empty;
        }

        /// <summary>
        /// The order is cut, then fill, then the inherited point, matching the order in which
        /// SetMyPointIds assigns them.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            return new List<string> { CutPointId, FillPointId, PointId};
        }
        public override List<string> GetMyLinkIds()
        {
            return new List<string> { CutLinkId, FillLinkId };
        }

        /// <summary>
        /// Two consecutive ids are used: seed 10 gives cut link "10" and fill link "11".
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            this.CutLinkId = seed.ToString();
            this.FillLinkId = (seed + 1).ToString();
        }
        /// <summary>
        /// With seed 10, the cut point gets "10" and the fill point gets "11". Then 12 is passed on
        /// to the base class for its own point ids.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            this.CutPointId = seed.ToString();
            this.FillPointId = (seed + 1).ToString();
            base.SetMyPointIds(seed + 2);
        }


        /// <summary>
        /// Each of the three ids is checked on its own, and only integer ids at or above StartAt
        /// are moved. Example with Offset 5 and StartAt 3: "2" stays "2", "3" becomes "8", and "-1"
        /// or any non-numeric id stays as it is.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int IntId = -1;

            // If it's a number update it
            if (int.TryParse(CutPointId,out IntId) && IntId >= StartAt)
            {
                IntId += Offset;
                CutPointId = IntId.ToString();
            }
            if (int.TryParse(FillPointId, out IntId) && IntId >= StartAt)
            {
                IntId += Offset;
                FillPointId = IntId.ToString();
            }
            if (int.TryParse(PointId, out IntId) && IntId >= StartAt)
            {
                IntId += Offset;
                PointId = IntId.ToString();
            }
            //else we leave it alone and assume this is compatible with the other geometries
        }

        /// <summary>
        /// Uses the same rule as OffsetPointIds, but for the two link ids.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int IntId = -1;

            // If it's a number update it
            if (int.TryParse(CutLinkId, out IntId) && IntId >= StartAt)
            {
                IntId += Offset;
                CutLinkId = IntId.ToString();
            }
            if (int.TryParse(FillLinkId, out IntId) && IntId >= StartAt)
            {
                IntId += Offset;
                FillLinkId = IntId.ToString();
            }
            //else we leave it alone and assume this is compatible with the other geometries
        }

        public override bool UseGetLabelText()
        {
            return true;
        }
        /// <summary>
        /// The inherited point id is checked first, so if ids coincide the base label wins. The cut
        /// and fill points get "(id)", followed by " Codes: " and the code list resolved against
        /// the parent subassembly when it is not blank. Example: cut id "4" with blank codes gives
        /// "(4)". An id that matches none of the three gives an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string ReturnVal = string.Empty;
            StringBuilder sb = null;

            if (Id == this.PointId)
            {
                ReturnVal = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == this.CutPointId)
            {
                sb = new StringBuilder();

                sb = sb.Append("(" + CutPointId + ")");

                if (this.CutPointCodes.Trim() != string.Empty)
                {
                    string Val = GsaGeometryHelper.GetParamValueGseLayout(this.CutPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + Val);
                }

                ReturnVal = sb.ToString();
                sb.Length = 0; sb = null;

            }
            else if (Id == this.FillPointId)
            {
                sb = new StringBuilder();

                sb = sb.Append("(" + FillPointId + ")");

                if (this.FillPointCodes.Trim() != string.Empty)
                {
                    string Val = GsaGeometryHelper.GetParamValueGseLayout(this.FillPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + Val);
                }

                ReturnVal = sb.ToString();
                sb.Length = 0; sb = null;
            }

            if (sb != null)
            {
                ReturnVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            return ReturnVal;
        }
        /// <summary>
        /// Links use square brackets instead of parentheses, and cut is checked before fill. An id
        /// matching neither leaves sb null, and the result is empty.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string ReturnVal = string.Empty;
            StringBuilder sb = null;

            if (Id == this.CutLinkId)
            {
                sb = new StringBuilder();

                sb = sb.Append("[" + CutLinkId + "]");

                if (this.CutLinkCodes.Trim() != string.Empty)
                {
                    string Val = GsaGeometryHelper.GetParamValueGseLayout(this.CutLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + Val);
                }
            }
            else if (Id == this.FillLinkId)
            {
                sb = new StringBuilder();

                sb = sb.Append("[" + FillLinkId + "]");

                if (this.FillLinkCodes.Trim() != string.Empty)
                {
                    string Val = GsaGeometryHelper.GetParamValueGseLayout(this.FillLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1d);
                    sb = sb.Append(" Codes: " + Val);
                }
            }
            // Only an id that matched one of the two links reaches here with a builder to turn
            // into text.
            if (sb != null)
            {
                ReturnVal = sb.ToString();
                sb.Length = 0; sb = null;
            }
            return ReturnVal;
        }


        #region Shared

        /// <summary>
        /// Returns true only when the target surface was hit; the hit point comes back in IntPt.
        /// After a hit exactly one of IsCut, IsFill and IsFlat is true, chosen by the sign of the
        /// slope that hit: positive is cut, negative is fill, zero is flat. After a miss all three
        /// are false.
        /// </summary>
        protected bool CalcDaylight(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, Point HingePoint, double Slope, bool LookRight, bool SignedSlope, out bool IsCut, out bool IsFill, out bool IsFlat, out Point IntPt)
        {
            IsCut = false;
            IsFill = false;
            IsFlat = false;

            // IntersectSurface() returns a delegate that is invoked at once. The trailing 1 is
            // passed through unchanged on both attempts.
            if (SaRtUtils.IntersectSurface()(this.TargetSurface, this.GetParentSubassembly(), HingePoint, Slope, LookRight, 1, out IntPt))
            {
                IsCut = Slope > 0;
                IsFill = Slope < 0;
                IsFlat = Slope == 0;
            }
            else
            {
                // The retry with the slope negated is allowed only when the slope sign is not
                // fixed.
                if (SignedSlope == false)
                {
                    // maybe the user accidentally let us look the wrong direction, but if we'd look the other way we'd hit a surface, then assume that's what they wanted
                    if (SaRtUtils.IntersectSurface()(this.TargetSurface, this.GetParentSubassembly(), HingePoint, Slope * -1, LookRight, 1, out IntPt))
                    {
                        // Slope is a value parameter, so flipping it changes only the
                        // classification below and not the caller's value. Example: -0.5 misses,
                        // 0.5 hits, and the result is reported as cut.
                        Slope *= -1;
                        IsCut = Slope > 0;
                        IsFill = Slope < 0;
                        IsFlat = Slope == 0;
                    }
                }
            }
            return IsCut || IsFill || IsFlat;
        }

        #endregion
    }
}
