/*
 * Overwrites the elevation, offset, codes and hidden flag of an existing point chosen by id, as a
 * flow step with its own virtual point. GetGeometry edits the target on the object returned by the
 * runtime utilities, so the changes land on geometry built by earlier steps. A target that is
 * missing, or whose Exists flag is false, is left alone. The step runs only when the reference
 * point is found, and in layout mode only when ApplyInLayoutMode parses as true. FindErrors checks
 * only that the target id is a positive integer.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using fastJSON;

using SybeTraAppUtils.Conversion;

using SybeTraUiAttributes.PropertyGrid;

using BelviRen.Enumerations;

using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Misc")]
    [GeometryTypeCode(GeometryTypeCodeEnum.ModifyPoint)]
    public class ModifyPoint : SingleVirtualPointFlowBase
    {
        /// <summary>
        /// Id of the point to modify; the "-1" default fails FindErrors until a real id is set.
        /// </summary>
        [Param("Target Point Id", ParamAttribute.ParamTypeEnum.PointId, 
          Category = "_References")]
        public string TargetPointId { get; set; }

        /// <summary>
        /// A blank value leaves the target's elevation unchanged; otherwise the text is resolved as
        /// a parameter and applied only if it parses.
        /// </summary>
        [Param("Elevation", ParamAttribute.ParamTypeEnum.Elevation,
            Category = "Geometry")]
        public string Elev { get; set; }

        [Param("Offset", ParamAttribute.ParamTypeEnum.Distance,
            Category = "Geometry")]
        public string Offset { get; set; }

        [Param("Point Codes", ParamAttribute.ParamTypeEnum.CodeList,
            Category = "Codes")]
        public string PointCodes { get; set; }

        /// <summary>
        /// Unlike the other settings, this carries Ignore rather than Param; GetGeometry reads it
        /// with ParseBool against the default true strings.
        /// </summary>
        [Ignore()]
        public string ApplyInLayoutMode { get; set; }

        public ModifyPoint()
        {
            TargetPointId     = "-1";
            Elev              = string.Empty;
            Offset            = string.Empty;
            PointCodes        = string.Empty;
            RefPoint          = "-1";
            ApplyInLayoutMode = "False";
        }

        #region Overrides

        /// <summary>
        /// Only the inherited IsHidden property is renamed, matched case-insensitively, to "Hide
        /// Point"; the return value tells the caller whether a new name was supplied.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {

            bool isChanged = false;

            if (propertyName.ToLower() == "ishidden")
            {
                NewDisplayName = "Hide Point";
                isChanged = true;

            }
            else
            {
                NewDisplayName = propertyName;
            }

            return isChanged;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ModifyPoint;
        }


        public override bool IsGetGeometryImplemented()
        {
            return true;
        }


        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {

            bool blnRes = true;

            ISaPointBase R = new SaPointBase();
            bool blnFoundReferencePointPoint = false;
            // Only the found flag is used; the returned reference point itself is not kept.
            SaRtUtils.GetRefPoint()(RefPoint,out blnFoundReferencePointPoint);

            if (blnFoundReferencePointPoint)
            {

                if ((Mode != SaMode.Layout) ||
                    (SaRtUtils.ParseBool()(ApplyInLayoutMode,GsaGeometryHelper.GetDefaultTrueValStrings())))
                {

                    // The changes below are made on the object GetPoint returns for this id.
                    ISaPointBase P = SaRtUtils.GetPoint()(TargetPointId);

                    if ((P != null) && (P.Exists))
                    {

                        ///Elev
                        ///
                        double dblSide = SaRtUtils.GetSide()();

                        // Elevation and offset are both resolved with the side factor read once
                        // above.
                        if (!(string.IsNullOrEmpty(Elev)))
                        {
                            double dblElev = double.NaN;
                            
                            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Elev,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide), out dblElev))
                            {
                                P.Elevation = dblElev;
                            }
                        }

                        ///Offset
                        ///
                        if (!(string.IsNullOrEmpty(Offset)))
                        {
                            double dblOff = double.NaN;

                            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Offset,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide), out dblOff))
                            {
                                // As with elevation, a blank or unparsable offset leaves the
                                // target's current offset in place.
                                P.Offset = dblOff;
                            }
                        }

                        ///Codes
                        ///
                        if (PointCodes == "--")
                        {
                            // "--" is a sentinel that clears the codes, unlike a blank value,
                            // which leaves them untouched; any other text is resolved as a
                            // parameter and assigned as is.
                            P.Codes = string.Empty;                            
                        }
                        else if (!(string.IsNullOrEmpty(PointCodes)))
                        {
                            string strPointCodes = SaRtUtils.GetParamValue()(PointCodes,GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint),dblSide);
                            P.Codes = strPointCodes;
                        }

                        // This step can only hide the point; a false value never unhides a point
                        // hidden earlier.
                        if (SaRtUtils.ParseBool()(IsHidden,GsaGeometryHelper.GetDefaultTrueValStrings()))
                        {
                            P.IsHidden = true;

                        }
                    }

                    // The base virtual point is produced only when this step actually ran; in both
                    // skip branches Points is null.
                    blnRes = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);


                    if ((Points != null) && (Points.Count() > 0))
                    {
                        foreach (ISaPointBase Pt in Points)
                        {
                            if (Pt.IsVirtual)
                            {
                                Pt.PointType = PointTypeEnum.Flow_ModifyVariable;
                            }

                        }

                    }


                }
                else
                {
                    Points = null;
                }
            }
            else
            {
                Points = null;
            }

            // Links and Shapes are cleared after the base call, so only the base class's points
            // pass through.
            Links = null;
            Shapes = null;

            R = null;

            // The result stays true when the step is skipped, so skipping is not reported as a
            // failure.
            return blnRes;
        }

        public override IEnumerable<string> FindErrors()
        {

            List<string> lstMessages = new List<string>();

            IEnumerable<string> enumInherited = base.FindErrors();

            // Values below 1 become -1 and unparsable text becomes -2, and both fall under the
            // same check and message; for example, "0" and "abc" both fail while "5" passes.
            int intTargetPoint = -1;
                        
            try
            {
                intTargetPoint = int.Parse(TargetPointId);
                if (intTargetPoint < 1)
                {
                    intTargetPoint = -1;
                }
            }
            catch (Exception)
            {
                intTargetPoint = -2;
            }

            if (intTargetPoint < 1)
            {
                lstMessages.Add(Properties.Resources.InvalidTargetPointSpecified);
            }
                        
            if ((enumInherited != null) && (enumInherited.Count() > 0))
            {
                lstMessages.AddRange(enumInherited);
            }

            return lstMessages;

        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // For example, "ModPoint: (12)".
            return string.Format("ModPoint: ({0})", TargetPointId);                   
        }

        #endregion
          

    }
}
