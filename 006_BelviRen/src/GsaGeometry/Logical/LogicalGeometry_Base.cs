/*
 * Defines logical steps that hang off one reference point and emit at most one virtual point
 * instead of drawn geometry. In Calculate mode, SingleVirtualPointFlowBase places that point at
 * the reference point shifted by evaluated offset and elevation deltas. It adds an extension link
 * when either delta is non-zero and records in OriginExists whether the reference point was found.
 * GetDwgName and LinkToText write text into subassembly variables, then mark the base's virtual
 * point as a variable-modifying flow point. InsertMidpointOnLink calls the base first and reads
 * OriginExists afterwards, so that call order matters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Objects;
using SybeTraAppUtils.Objects.Results;
using SybeTraAppUtils.Conversion;
using BelviRen.SaUtils;
using System.Windows;
using BelviRen.Utilities;


namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Holds the one reference point that every logical step is positioned against.
    /// </summary>
    [Serializable]
    public abstract class LogicalGeometryBase : GsaGeometryBase, IGeomWithRefPt
    {

        [Param("Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_Identity")]
        public string RefPoint { get; set; }


        /// <summary>
        /// The layout geometry is just the coordinates of the reference point.
        /// </summary>
        public override Point[] GetLayoutGeometry(GsaGeometryHelper.GetPointCoordsDelegate GetPointGeometryMethod)
        {
            return new[] { GetPointGeometryMethod(RefPoint) };
        }

        public virtual IEnumerable<string> GetMyRefPointIds()
        {
            return new[] { RefPoint };
        }
    }


    [Serializable]
    public abstract class SingleVirtualPointFlowBase : LogicalGeometryBase
    {
        /// <summary>
        /// Set as a side effect of GetGeometry from the reference point lookup, in every mode. A
        /// subclass that reads it must do so after calling the base GetGeometry.
        /// </summary>
        protected bool OriginExists = false;

        public SingleVirtualPointFlowBase() : base()
        {
            LayoutDeltaOffset = "0";
            LayoutDeltaElevation = "0";
        }

        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }


        /// <summary>
        /// Subclasses may override these two hooks: one decides whether the emitted point is
        /// virtual, the other whether the layout deltas are applied only when the reference point
        /// exists. The subclasses here keep both defaults of true.
        /// </summary>
        protected virtual bool IsNewPointVirtual()
        {
            return true;
        }

        protected virtual bool DependsOnOriginInLayout()
        {
            return true;
        }


        /// <summary>
        /// Always returns true and never makes shapes. Outside Calculate mode, or when the lookup
        /// returns no point object, it makes no points or links either.
        /// </summary>
        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var origin = SaRtUtils.GetRefPoint()(RefPoint, out OriginExists);

            var saPt = new SaPointBase();
            var side = SaRtUtils.GetSide()();

            if (Mode == Enumerations.SaMode.Calculate)
            {
                if (origin.IsNotNull())
                {
                    double dOfs = 0;
                    double dElev = 0;
                    // When the deltas are skipped they stay 0, so the point sits on the origin and
                    // no extension link is made. RefPoint must parse as an integer, because it is
                    // passed as the evaluation context.
                    if (OriginExists || !DependsOnOriginInLayout())
                    {
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out dOfs);
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out dElev);
                    }

                    // The offset delta is mirrored by side: origin offset 2, side -1 and a delta
                    // of 1.5 give 0.5, while side 1 gives 3.5.
                    saPt.Offset = origin.Offset + (side * dOfs);
                    // Elevation is not mirrored by side; the elevation delta applies as given.
                    saPt.Elevation = origin.Elevation + dElev;
                    saPt.IsVirtual = IsNewPointVirtual();
                    // The point gets id -1 and is tied back to this step through SetGeom and
                    // GeometryId.
                    saPt.Id = -1;
                    saPt.SetGeom(this);
                    saPt.GeometryId = GeometryId;

                    Points = new[] { saPt };

                    var vLinkTarget = new Vector(dOfs, dElev);
                    // Only a non-zero delta produces a link. Deltas (0, 0) give no link, while (0,
                    // 0.3) give a link from the origin to the new point. That link uses the parent
                    // subassembly's extension link code and is typed as a target point extension
                    // line.
                    if (vLinkTarget.Length > 0)
                    {
                        // create 'extension link'
                        var saLink = new SaLinkBase();
                        saLink.Id = -1;
                        saLink.Codes = GetParentSubassembly().PointExtensionLinkCode;
                        saLink.LinkType = LinkTypeEnum.TargetPointExtensionLine;

                        saLink.GeometryId = GeometryId;
                        saLink.P0 = origin;
                        saLink.P1 = saPt;

                        Links = new[] { saLink };
                    }
                    else
                        Links = null;
                }
                else
                {
                    Points = null;
                    Links = null;
                }
            }
            else
            {
                Points = null;
                Links = null;
            }
            Shapes = null;

            return true;
        }


    }

    /// <summary>
    /// Copies the current drawing's file name and its directory into the named variables; either
    /// name may be left blank, but not both.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Misc")]
    [GsaGeometry.MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GsaGeometry.GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.GetDwgName)]
    public class GetDwgName : SingleVirtualPointFlowBase
    {
        #region --- properties ---

        /// <summary>
        /// These hold the names of the variables that receive the results, not the values
        /// themselves.
        /// </summary>
        [Param("Drawing Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DrawingName { get; set; }

        [Param("Directory", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string Directory { get; set; }
        #endregion --- properties ---

        public GetDwgName() : base()
        {
            DrawingName = string.Empty;
            Directory = string.Empty;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.GetDwgName;
        }

        /// <summary>
        /// Lists each non-blank target variable name, trimmed. FindErrors treats an empty list as a
        /// missing-variable error.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            var retVal = new List<string>();
            if (!string.IsNullOrWhiteSpace(DrawingName))
            {
                retVal.Add(DrawingName.Trim());
            }
            if (!string.IsNullOrWhiteSpace(Directory))
            {
                retVal.Add(Directory.Trim());
            }
            return retVal;
        }

        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            // The base error list is reported first, followed by this element's own check.
            errors.AddRange(base.FindErrors() ?? Enumerable.Empty<string>());

            if (GetModifiedVariablesImplement().Count() == 0)
            {
                errors.Add(Properties.Resources.RequiredVariablesNotSpecified);
            }
            return errors;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {            
            var originExists = false;
            SaRtUtils.GetRefPoint()(RefPoint, out originExists);
            // Variables are written only outside Calculate mode, and only when the reference point
            // is found and the drawing path is not blank. The base, by contrast, makes its virtual
            // point only in Calculate mode.
            if (Mode != Enumerations.SaMode.Calculate)
            {
                if (originExists)
                {
                    var fullPath = LogFileUtilities.DwgName;
                    if (!string.IsNullOrWhiteSpace(fullPath))
                    {
                        if (!string.IsNullOrWhiteSpace(DrawingName))
                        {
                            string dName = null;
                            try
                            {
                                // For a path such as C:\work\road.dwg, the file name is road.dwg
                                // and the directory is C:\work. If the Path call throws or yields
                                // null, the variable receives [ERROR!] instead.
                                dName = System.IO.Path.GetFileName(fullPath);
                            }
                            catch (Exception)
                            {
                            }
                            SaRtUtils.SetVariableValue()(DrawingName, dName ?? "[ERROR!]", GetParentSubassembly());
                        }
                        if (!string.IsNullOrWhiteSpace(Directory))
                        {
                            string d = null;
                            try
                            {
                                d = System.IO.Path.GetDirectoryName(fullPath);
                            }
                            catch (Exception)
                            {
                            }
                            SaRtUtils.SetVariableValue()(Directory, d ?? "[ERROR!]", GetParentSubassembly());
                        }
                    }
                }
            }

            // The base looks up the reference point again and, in Calculate mode, returns the
            // single virtual point, which is then typed as a variable-modifying flow point.
            bool retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (ISaPointBase pt in Points)
                {
                    if (pt.IsVirtual)
                    {
                        pt.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            return retVal;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// UseGetLabelText is not overridden in this class, so it keeps returning false from
        /// GsaGeometryBase.
        /// </summary>
        public override string GetNonGeometryLabelText()
        {
            return $"GetDwgName()";
        }
    }

    /// <summary>
    /// Inserts an existing point into an existing link as a midpoint, in addition to the base's
    /// virtual point.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Misc")]
    [GsaGeometry.GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.InsertMidpointOnLink)]
    [GsaGeometry.MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class InsertMidpointOnLink : SingleVirtualPointFlowBase
    {
        public InsertMidpointOnLink() : base()
        {
            TargetPointId = "-1";
            TargetLinktId = "-1";
        }

        [Param("Target Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string TargetPointId { get; set; }

        [Param("Target Link Id", ParamAttribute.ParamTypeEnum.LinkId, false, Category = "_References")]
        public string TargetLinktId { get; set; }
        
        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // The base call must come first, because it sets OriginExists, which gates everything
            // below.
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (OriginExists)
            {
                var ptTarget = SaRtUtils.GetPoint()(TargetPointId);
                if (ptTarget.IsNotNull() && ptTarget.Exists)
                {
                    var saLink = SaRtUtils.GetLink()(TargetLinktId);
                    if (saLink.IsNotNull() && saLink.Exists)
                    {
                        // InsertMidpoint acts on the link object that GetLink returns, in any
                        // mode, once the origin, the target point and the target link all exist.
                        saLink.InsertMidpoint(ptTarget);

                        // The mode here comes from the runtime delegate, not the Mode argument. In
                        // Calculate mode on an SaS host, a hidden virtual link is appended to any
                        // links the base made. It copies the target's end points and its midpoints
                        // as they stand after the insertion.
                        if (SaRtUtils.GetCurrentMode()() == Enumerations.SaMode.Calculate && SaRtUtils.GetHostIsSaS()())
                        {
                            var saLinkListing = new List<ISaLinkBase>();

                            if (Links.IsNotNull() && Links.Count() > 0)
                            {
                                saLinkListing.AddRange(Links);
                            }

                            var saHiddenLink = new SaLinkBase();
                            saHiddenLink.Id = -1;
                            saHiddenLink.GeometryId = GeometryId;
                            saHiddenLink.LinkType = LinkTypeEnum.Virtual;
                            saHiddenLink.IsHidden = true;
                            saHiddenLink.P0 = saLink.P0;
                            saHiddenLink.P1 = saLink.P1;
                            saHiddenLink.AddMidpoints(saLink.GetMidPoints());
                            saLinkListing.Add(saHiddenLink);

                            Links = saLinkListing;

                        }
                    }
                }
            }

            return retVal;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.InsertMidpointOnLink;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Gives, for example, "InsertMidPt: (7)" for target point 7.
            return string.Format("InsertMidPt: ({0})", TargetPointId);
        }

        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();
            var baseErrors = base.FindErrors();

            // Each target id must parse as an integer of at least 1. The default "-1" and an
            // unparsable "abc" both give an error, while "5" gives none. This step's own errors
            // are listed before the base's errors.
            var nTarg = -1;
            try
            {
                nTarg = int.Parse(TargetPointId);
                if (nTarg < 1)
                {
                    nTarg = -1;
                }
            }
            catch (Exception)
            {
                nTarg = -2;
            }

            if (nTarg < 1)
            {
                errors.Add(Properties.Resources.InvalidTargetPointSpecified);
            }

            var nLink = -1;
            try
            {
                nLink = int.Parse(TargetLinktId);
                if (nLink < 1)
                {
                    nLink = -1;
                }
            }
            catch (Exception)
            {
                nLink = -2;
            }

            if (nLink < 1)
            {
                errors.Add(Properties.Resources.InvalidTargetLinkSpecified);
            }

            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }

            return errors;
        }
    }

    /// <summary>
    /// Writes the point coordinates of a target link as text into one variable.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Misc")]
    [GsaGeometry.MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GsaGeometry.GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.LinkToText)]
    public class LinkToText : SingleVirtualPointFlowBase
    {
        #region --- constructor, params ---

        public LinkToText()
            : base()
        {
            VariableName = string.Empty;
            TargetLinkId = string.Empty;
            UseRelativeCoords = "No";
            ApplySide = "No";
        }

        [Param("Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        [Param("Target Link Id", ParamAttribute.ParamTypeEnum.LinkId, false, Category = "Logical Properties")]
        public string TargetLinkId { get; set; }

        [Param("Use Relative Coordinates", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string UseRelativeCoords { get; set; }

        [Param("Apply Side to Relative Coordinates", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplySide { get; set; }
        #endregion --- constructor, params ---

        /// <summary>
        /// Returns the name as entered, untrimmed, when it is not blank.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if (!string.IsNullOrEmpty(VariableName.Trim()))
            {
                return new[] { VariableName };
            }
            else
            {
                return new string[0];
            }
        }

        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            var baseErrors = base.FindErrors();

            // A blank variable name is the only check added here, and it is listed before the
            // base's errors.
            if (VariableName.Trim() == string.Empty)
            {
                errors.Add(Properties.Resources.RequiredVariableNameNotSpecified);
            }

            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }

            return errors;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var originExists = false;
            SaRtUtils.GetRefPoint()(RefPoint, out originExists);

            // The text is built whenever the reference point is found, in any mode. The two Yes/No
            // flags are parsed from their raw text without parameter evaluation. A missing link
            // leaves the variable unchanged.
            if (originExists)
            {
                var blnUseRelCoords = SaRtUtils.ParseBool()(UseRelativeCoords, null);
                // The side factor applies only to relative X steps, and only when ApplySide is
                // true; otherwise the factor is 1.
                double dblSide = SaRtUtils.ParseBool()(ApplySide, null) ? SaRtUtils.GetSide()() : 1;
                var targLink = SaRtUtils.GetLink()(TargetLinkId);
                if (targLink.IsNotNull())
                {
                    var pts = targLink.GetAllPoints();
                    var sb = new StringBuilder("{");
                    for (int x = 0; x < pts.Count(); x++)
                    {
                        if (x > 0)
                        {
                            sb.Append(";");
                        }
                        var pt = pts.ElementAt(x);
                        // Relative mode gives each step from the previous point's ToPoint
                        // position, and the first entry is [0,0]. For positions (0,0), (2,1) and
                        // (5,-1) with side -1, this gives {[0,0];[-2,1];[-3,-2]}.
                        if (blnUseRelCoords)
                        {
                            Vector vRelVector = new Vector(0, 0);
                            if (x > 0)
                            {
                                var ptPrev = pts.ElementAt(x - 1);
                                vRelVector = pt.ToPoint() - ptPrev.ToPoint();
                            }

                            sb.Append(string.Format("[{0},{1}]", (vRelVector.X * dblSide).ToInvariantString(), vRelVector.Y.ToInvariantString()));
                        }
                        else
                        {
                            // Absolute mode lists offset,elevation pairs separated by semicolons;
                            // for example, {0,0;2,1;5,-1}.
                            sb.Append(string.Format("{0},{1}", pt.Offset.ToInvariantString(), pt.Elevation.ToInvariantString()));
                        }
                    }
                    sb.Append("}");
                    SaRtUtils.SetVariableValue()(VariableName, sb.ToString(), GetParentSubassembly());

                    sb.Clear();
                    sb.Length = 0;
                }
            }

            // As in GetDwgName, the base's virtual point is retyped as a variable-modifying flow
            // point.
            bool retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (ISaPointBase pt in Points)
                {
                    if (pt.IsVirtual)
                    {
                        pt.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            return retVal;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.LinkToText;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Gives, for example, "LinkToText: [4] => Pts".
            return $"LinkToText: [{TargetLinkId}] => {VariableName}";
        }

    }

    /// <summary>
    /// Formats with the invariant culture, so 1.5 is written as 1.5 even where the current culture
    /// uses a decimal comma that would clash with the coordinate separators.
    /// </summary>
    internal static class DoubleExtension
    {
        public static string ToInvariantString(this double val)
        {
            return val.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
