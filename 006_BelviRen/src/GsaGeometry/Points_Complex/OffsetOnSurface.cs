/*
 * Places one point at an absolute offset whose elevation is read from a named surface, except in
 * layout mode, where a fixed delta elevation is used instead. FindErrors requires a target surface
 * name and rejects one that contains a modifier. SetDefaultValues lets the editor replace the
 * layout delta with the stored setting. GetGeometry resolves the offset first, because the surface
 * is sampled at the point's final absolute offset.
 */
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ParamAttribute = BelviRen.ParamAttribute;
using ParamTypeEnum = BelviRen.ParamAttribute.ParamTypeEnum;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.OffsetOnSurface)]
    [GeometrySubcategory("Surface")]
    public class OffsetOnSurface : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        #region " Constructors "

        public OffsetOnSurface()
            : base()
        {
            this.Offset = "0.0";
            this.OffsetTarget = string.Empty;
            this.TargetSurface = string.Empty;
            // In layout mode the surface is not sampled, so this delta gives the point a visible
            // height. With 1.0 it sits one unit above the reference point.
            this.LayoutDeltaElevation = "1.0";
        }

        #endregion //Constructors



        #region " IRequiresSetDefaultValuesInEditor Members "

        public void SetDefaultValues()
        {
            // Overwrites the constructor default with the value from the application settings,
            // stored as text like every other parameter.
            this.LayoutDeltaElevation = Settings.Default.DefaultDeltaElevation.ToString();
        }

        #endregion //IRequiresSetDefaultValuesInEditor Members



        #region " GSA Overrides "

        public override IEnumerable<string> FindErrors()
        {
            List<string> myErrors = new List<string>();

            IEnumerable<string> baseErrors = base.FindErrors();

            if (this.TargetSurface.Trim() == string.Empty)
            {
                myErrors.Add(Resources.RequiredTargetSurfaceNotSpecified);
            }

            // The match ignores case because the name is upper-cased first. In this verbatim
            // string both backslashes are literal, so the text searched for is \\MOD[.
            if (this.TargetSurface.Trim().ToUpper().Contains(@"\\MOD["))
            {
                myErrors.Add(Resources.TargetSurfaceNoModifier);
            }

            // Base messages are appended after the surface checks.
            if (baseErrors != null) if (baseErrors.Count() > 0)
                {
                    myErrors.AddRange(baseErrors);
                }

            return myErrors;
        }

        #endregion //GSA Overrides



        #region " Custom Function Parameters "

        [Param("Offset", ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Offset { get; set; }

        [Param("Offset Target Parameter Name", ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        [Param("Target Surface Parameter Name", ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        [Param("Layout Delta Elevation", ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }

       

        #endregion //Custom Function Parameters



        #region " Geometry Function Overrides "

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.OffsetOnSurface;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            var Side = SaRtUtils.GetSide()();

            ISaPointBase refp1 = new SaPointBase();
            bool pt1Exists = false;
            refp1 = SaRtUtils.GetRefPoint()(this.RefPoint, out pt1Exists);

            double xoffsetnew = 0.0;
            double elevdelta = 0.0;


            double dblsink;


            if (pt1Exists)
            {
                dblsink = double.NaN;
                if (ConversionUtils.TryParseDouble(
                                SaRtUtils.GetParamValue()(this.Offset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side), 
                                out dblsink))
                {
                    // Offset is absolute. Example: Side -1, Offset 3, reference offset 2 gives -3
                    // - 2 = -5, so the point's absolute offset is -3.
                    xoffsetnew = (Side * dblsink) - refp1.Offset;
                }

                if (Mode != SaMode.LayoutMode)
                {
                    dblsink = double.NaN;
                    // Outside layout mode, a named OffsetTarget that parses replaces Offset before
                    // the surface is sampled.
                    if (this.OffsetTarget != string.Empty)
                        if (ConversionUtils.TryParseDouble(
                                            SaRtUtils.GetParamValue()(this.OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                            out dblsink))
                        {
                            xoffsetnew = (Side * dblsink) - refp1.Offset;
                        }


                    // The surface is sampled at the absolute offset, which is the reference offset
                    // plus the change. Example: if the surface gives 8.4 at offset -3 and the
                    // reference is at 10, the change is -1.6 and the point lands at elevation 8.4.
                    dblsink = SaRtUtils.GetElevationOnSurface()(this.TargetSurface, refp1.Offset + xoffsetnew);
                    elevdelta = dblsink - refp1.Elevation;
                }
                else
                {
                    // In layout mode LayoutDeltaElevation is a change relative to the reference
                    // point, not an absolute elevation. If it does not parse, the change stays 0.
                    dblsink = double.NaN;
                    if (ConversionUtils.TryParseDouble(
                                        SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                        out dblsink))
                    {
                        elevdelta = dblsink;
                    }
                }


            }

           

            // When the reference point is missing, both changes are 0, so the point sits on the
            // returned reference, with Exists false and no codes.
            var thesevects = new Vector(xoffsetnew, elevdelta);
            var mycodes = pt1Exists
                            ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side)
                            : string.Empty;

            var thispt = new SaPointBase();

            thispt.Exists = pt1Exists;
            thispt.GeometryId = GeometryId;
            thispt.Id = int.Parse(PointId);
            thispt.FromPoint(refp1.ToPoint() + thesevects);
            thispt.Codes = mycodes;
            // RefPoint and PointId must hold integer text for the int.Parse calls.
            thispt.SetGeom(this);

            Points = new ISaPointBase[] { thispt };
            Links = null;
            Shapes = null;

            return true;
        }

        #endregion //Geometry Function Overrides

    }
}
