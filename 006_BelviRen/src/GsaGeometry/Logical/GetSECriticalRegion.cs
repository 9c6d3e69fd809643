/*
 * Fetches superelevation critical-station data for the parent subassembly at runtime and writes
 * the station description and the distances into the variables the user named. Outside runtime, it
 * only builds the base class's flow point, and only when the reference point is relative-plus or
 * the host is SaS. At runtime, the base geometry is never built, so Points, Links and Shapes stay
 * null. The error text from the data call is written even when the call fails. FindErrors requires
 * at least one of the three data targets; ErrorMessage does not count toward that.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.ObjectSystemUtils.Attributes;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.Properties;
using TordaVel.Enumerations;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.GetSECriticalRegion)]
    [GeometrySubcategory("Misc")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public class GetSECriticalRegion : SingleVirtualPointFlowBase
    {
        #region Postback local, custom, parameters

        /// <summary>
        /// Each of these holds a variable name, not a value; a blank name means that piece of data
        /// is not written.
        /// </summary>
        [Param("Distance From Previous Critical Station", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DistanceFromPreviousCriticalStation { get; set; }

        [Param("Distance Between Critical Stations", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DistanceBetweenCriticalStations { get; set; }

        [Param("Critical Station Description", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string CriticalStationDescription { get; set; }

        /// <summary>
        /// Optional, and not part of the FindErrors check; when set, it receives the data call's
        /// error text on success and on failure.
        /// </summary>
        [Param("Error Message", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ErrorMessage { get; set; }
        #endregion Postback local, custom, parameters

        public GetSECriticalRegion()
        {
            // Initialised to empty so the Trim calls in FindErrors and GetGeometry never meet
            // null.
            DistanceBetweenCriticalStations =
                DistanceFromPreviousCriticalStation =
                CriticalStationDescription =
                ErrorMessage =
                string.Empty;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.GetSECriticalRegion;
        }

        #region Error Finding

        /// <summary>
        /// To be overridden by child classes for custom or additional error checking
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> FindErrors()
        {
            // The error is added only when all three data targets are blank; local errors come
            // before the base errors.
            List<string> Errors = new List<string>();
            IEnumerable<string> BaseErrors = base.FindErrors();

            if
                (
                (CriticalStationDescription.Trim() == string.Empty) &&
                (DistanceBetweenCriticalStations.Trim() == string.Empty) &&
                (DistanceFromPreviousCriticalStation.Trim() == string.Empty)
                )
            {
                Errors.Add(Resources.MustSpecifyAtLeastOneCriticalStationPostbackVariable);
            }

            if (BaseErrors != null && BaseErrors.Count() > 0)
            {
                Errors.AddRange(BaseErrors);
            }

            return Errors;
        } // FindErrors //
        #endregion Error Finding

        #region Geometry
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry
            (
                SaMode Mode,
                SubassemblyRuntimeUtilities SaRtUtils,
                out IEnumerable<ISaPointBase> Points,
                out IEnumerable<ISaLinkBase> Links,
                out IEnumerable<ISaShapeBase> Shapes
            )
        {
            bool RefPointRelativePlus = false;
            // The resolved point is discarded; only the relative-plus flag is needed to decide
            // which branch runs.
            SaRtUtils.GetRefPoint()(RefPoint, out RefPointRelativePlus);

            // These are the results whenever no branch builds geometry: success with null outputs.
            // That covers runtime and layout mode when neither gate condition holds.
            bool Succeeded = true;
            Points = null;
            Links = null;
            Shapes = null;

            if (Mode != SaMode.Runtime)
            {
                // In layout mode the point is drawn when the reference point is relative-plus or
                // the host is SaS; otherwise nothing is produced.
                if (RefPointRelativePlus || SaRtUtils.GetHostIsSaS()())
                {
                    Succeeded = base.GetGeometry
                        (
                            Mode,
                            SaRtUtils,
                            out Points,
                            out Links,
                            out Shapes
                        );

                    if (Points != null && Points.Count() > 0)
                    {
                        foreach (ISaPointBase CurrentPoint in Points)
                        {
                            // Virtual points are retyped as variable-modifying flow points, as in
                            // the other flow elements.
                            if (CurrentPoint.IsVirtual)
                            {
                                CurrentPoint.PointType = PointTypeEnum.Flow_ModifyVariable;
                            }
                        }
                    }
                } // if (RefPointRelativePlus || SaRtUtils.HostIsSaS()()) //
            } // if (Mode != SaMode.Runtime) //
            else if (RefPointRelativePlus)
            {
                // Runtime path, reached only when the reference point is relative-plus; the base
                // geometry is not called here.
                double DeltaStnFromPrevious = 0;
                double DeltaStnFromPreviousToNext = 0;
                string ErrorText = string.Empty;
                string StationText = string.Empty;

                // The three data variables are written only when this call reports success;
                // otherwise they keep their previous values.
                if
                    (
                    SaRtUtils.GetSuperelevationCriticalStationData()(
                        GetParentSubassembly(),
                        out
                        StationText,
                        out
                        DeltaStnFromPrevious,
                        out
                        DeltaStnFromPreviousToNext,
                        out
                        ErrorText
                    )
                    )
                {
                    // Each target is written independently, so a user can collect just the
                    // description, just one distance, or any mix.
                    if (CriticalStationDescription.Trim() != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(
                            CriticalStationDescription,
                            StationText,
                            GetParentSubassembly()
                        );
                    }

                    if (DistanceFromPreviousCriticalStation.Trim() != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(
                            DistanceFromPreviousCriticalStation,
                            DeltaStnFromPrevious,
                            GetParentSubassembly()
                        );
                    }

                    if (DistanceBetweenCriticalStations.Trim() != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(
                            DistanceBetweenCriticalStations,
                            DeltaStnFromPreviousToNext,
                            GetParentSubassembly()
                        );
                    }
                }


                // This runs outside the success check, so a failed call still passes its error
                // text to the named variable.
                if (ErrorMessage.Trim() != string.Empty)
                {
                    SaRtUtils.SetVariableValue()(
                        ErrorMessage,
                        ErrorText,
                        GetParentSubassembly()
                    );
                }
            }


            // At runtime this is always true, because the data call's result is never folded into
            // it.
            return Succeeded;
        }
        #endregion Geometry

        #region Overridees
        /// <summary>
        /// A fixed label, since the element has no single parameter worth showing.
        /// </summary>
        public override string GetNonGeometryLabelText()
        {
            return "GetSECriticalRegion";
        }

        public override bool UseGetLabelText()
        {
            return true;
        }
        #endregion Overridees
    }
}
