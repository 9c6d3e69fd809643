/*
 * Builds a link through the LinkBase geometry, then, outside layout mode, fills it with target
 * surface points lying between the link's end offsets. The surface points are ordered to run from
 * P0 to P1 and their two end points dropped. Each remaining point becomes a hidden midpoint, added
 * both to the link and to the returned points. When both variable names are set, the link's high
 * and low elevations are written to those variables. FindErrors requires a target surface with no
 * modifier, and the link label gains the surface name.
 */
#region Using

using System;
using System.Collections.Generic;
using System.Linq;

using System.Windows;

using static BelviRen.GsaGeometry.GsaGeometryHelper;

using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.TxtHlpr;

using SybeTraAppUtils.Conversion;

using System.Collections;

#endregion // Using

namespace BelviRen.GsaGeometry.Links
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometrySubcategory("Surface")]
    [GeometryTypeCode(GeometryTypeCodeEnum.FollowSurface)]
    public class FollowSurface : LinkBase
    {       
        #region Constructor

        /// <summary>
        /// Empty strings keep the Trim calls from meeting null. Elevation postback stays off until
        /// both names are filled.
        /// </summary>
        public FollowSurface()
        {
            this.TargetSurface = string.Empty;

            this.HighElevationVariableName = string.Empty;
            this.LowElevationVariableName = string.Empty;
        }
    
        #endregion // Constructor

        #region HighElevationVariableName

        [Param("High Elevation Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string HighElevationVariableName { get; set; }

        #endregion // HighElevationVariableName

        #region LowElevationVariableName

        [Param("Low Elevation Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string LowElevationVariableName { get; set; }

        #endregion // LowElevationVariableName

        #region FindErrors

        /// <summary>
        /// This class's errors are listed first and the base errors after them.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var Errors = new List<string>();

            var SuperResults = base.FindErrors();
            
            if (this.TargetSurface.Trim() == string.Empty)
            {
                Errors.Add(Resources.RequiredTargetSurfaceNotSpecified);
            }
            
            // After C# escaping the literal is \\MOD[. Uppercasing the surface name first makes
            // the check case-insensitive, so \\mod[ is rejected too.
            if (this.TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))
            {
                Errors.Add(Resources.TargetSurfaceNoModifier);
            }
            
            if (SuperResults != null && SuperResults.Count() > 0)
            {
                Errors.AddRange(SuperResults);
            }
            
            return Errors;
        }

        #endregion // FindErrors

        #region GetMyGeometryTypeCode

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.FollowSurface;
        }

        #endregion // GetMyGeometryTypeCode

        #region IsGetGeometryImplemented

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        #endregion // IsGetGeometryImplemented

        #region GetGeometry

        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Points, Links and Shapes come from the base; this method only adds to them and
            // always returns the base's result.
            var Results = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Mode != SaMode.Layout)
            {
                // Only the first link is filled. Null or empty Links leaves the base output
                // untouched.
                var MyLink =
                    Links != null && Links.Count() > 0 ?
                    Links.First() as SaLinkBase : null;

                // Zero-length links are skipped, so no surface query runs for them.
                if (MyLink != null && MyLink.Length() > 0.0)
                {
                    var SurfacePoints = SaRtUtils.GetSurfacePoints()(this.TargetSurface, GetParentSubassembly(), MyLink.P0.Offset, MyLink.P1.Offset);

                    // Order is fixed only when there are at least two points, and a link with
                    // equal end offsets keeps the surface's order. Example: P0 offset 5, P1 offset
                    // -5, surface X values -5, -2, 0, 3, 5 are reversed to 5, 3, 0, -2, -5.
                    if (SurfacePoints.Count() > 1)
                    {
                        if (MyLink.P0.Offset > MyLink.P1.Offset) // built in reverse order, so reverse the surface points
                        {
                            if (SurfacePoints.First().X < SurfacePoints.Last().X)
                            {
                                SurfacePoints = SurfacePoints.Reverse();
                            }
                        }
                        else
                        {
                            if (MyLink.P0.Offset < MyLink.P1.Offset)
                            {
                                if (SurfacePoints.First().X > SurfacePoints.Last().X)
                                {
                                    SurfacePoints = SurfacePoints.Reverse();
                                }
                            }
                        }
                    }

                    // The ends are dropped by coordinate equality, since Point compares by value,
                    // so any inner point equal to an end is dropped too. In the example, 3, 0 and
                    // -2 remain.
                    var MyPoints =
                        (from p in SurfacePoints
                        where p != SurfacePoints.First() &&
                              p != SurfacePoints.Last()
                        select CreateSurfacePoint(p, MyLink)).ToArray();

                    // The query is run once, so the link and the returned points share the same
                    // point objects.
                    if (MyPoints != null && MyPoints.Count() > 0)
                    {
                        // The midpoints reach the link in P0-to-P1 order.
                        MyLink.AddMidpoints(MyPoints.Cast<ISaPointBase>().ToArray());

                        if (Points == null)
                        {
                            Points = MyPoints.Cast<ISaPointBase>().ToArray();
                        }
                        else
                        {
                            // Union merges the new points with the base points and drops
                            // duplicates under the points' default equality.
                            Points = Points.Union(MyPoints.Cast<ISaPointBase>().ToArray());
                        }
                    }

                    // Both names must be set; with either one blank, neither variable is written.
                    if (this.HighElevationVariableName.Trim() != string.Empty &&
                        this.LowElevationVariableName.Trim() != string.Empty)
                    {
                        double HighElevation = double.NaN;
                        double LowElevation = double.NaN;

                        // The values are written only when GetHighLowZ reports success. It runs on
                        // the link after its surface midpoints have been added.
                        if (MyLink.GetHighLowZ(out HighElevation, out LowElevation))
                        {
                            if (this.HighElevationVariableName.Trim() != string.Empty)
                            {
                                SaRtUtils.SetVariableValue()(this.HighElevationVariableName, HighElevation, GetParentSubassembly());
                            }

                            if (this.LowElevationVariableName.Trim() != string.Empty)
                            {
                                SaRtUtils.SetVariableValue()(this.LowElevationVariableName, LowElevation, GetParentSubassembly());
                            }
                        }
                    }
                }
            }

            return Results;
        }

        #endregion // GetGeometry

        #region CreateSurfacePoint

        /// <summary>
        /// Each surface point gets the fixed Id -2 and no codes, and is marked hidden and deferred.
        /// It exists only while the link and both of its end points exist.
        /// </summary>
        private SaPointBase CreateSurfacePoint(Point p, SaLinkBase MyLink)
        {
            var NewPoint = new SaPointBase();
            NewPoint.Id = -2;
            NewPoint.IsDeferred = true;
            NewPoint.GeometryId = this.GeometryId;
            NewPoint.SetGeom(this);
            NewPoint.Codes = string.Empty;
            NewPoint.IsHidden = true;
            NewPoint.FromPoint(p);
            NewPoint.Exists = MyLink.P0.Exists && MyLink.P1.Exists && MyLink.Exists;
            return NewPoint;
        }

        #endregion // CreateSurfacePoint

        #region GetLinkLabelText

        public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            // read in base version.

            var Results = base.GetLinkLabelText(Id, GetPointCodesMethod);

            // Every "]" in the base label gains the suffix. For example, "Link [4]" with surface
            // "Ground" becomes "Link [4] (Ground)".
            return Results.Replace("]", string.Format("] ({0})", this.TargetSurface));
        }

        #endregion // GetLinkLabelText

        #region TargetSurface

        /// <summary>
        /// FindErrors requires this to be non-empty and free of \\MOD[. It is passed to
        /// GetSurfacePoints and shown in the link label.
        /// </summary>
        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        #endregion // TargetSurface
    }
}
