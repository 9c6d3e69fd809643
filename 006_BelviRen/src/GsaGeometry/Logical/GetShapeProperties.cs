/*
 * Totals the area of shapes picked by an id list and a code list, counts them and lists their ids
 * and codes, then writes those results into named variables and a parameter of the parent
 * subassembly. GetGeometry does the lookup and the writes when its reference point query sets the
 * hasJunk flag. In layout mode it skips this work unless ApplyInLayoutMode allows it. It then
 * always hands off to the base class for points and marks the virtual ones as variable-modifying.
 * FindErrors, GetModifiedVariablesImplement and GetModifiedParamsImplement read the same target
 * name properties, so these names decide both what is written and what is reported as modified.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry.Polygons;
using BelviRen.Utilities.Geometry.Points;
using BelviRen.Properties;
using BelviRen.Utilities;
using BelviRen.Utilities.Geometry.Links;


namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.GetShapeProperties)]
    [GeometrySubcategory("Calculations")]
    public class GetShapeProperties : SingleVirtualPointFlowBase
    {

        /// <summary>
        /// Every string property starts empty rather than null, because GetGeometry calls Split on
        /// the target lists and ToLower on ApplyInLayoutMode with no null checks; layout-mode
        /// evaluation is on by default.
        /// </summary>
        public GetShapeProperties()
            : base()
        {
            TargetShapeCodes = string.Empty;
            TargetShapeIds = string.Empty;
            AreaVariableName = string.Empty;
            AreaParamName = string.Empty;
            FoundShapeIdsVariableName = string.Empty;
            FoundShapeCodesVariableName = string.Empty;
            CountVariableName = string.Empty;
            ApplyInLayoutMode = "Yes";
        }

        /// <summary>
        /// Comma-separated codes; each entry is trimmed and blank entries are dropped before
        /// matching.
        /// </summary>
        [Param("Target Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetShapeCodes { get; set; }

        /// <summary>
        /// Comma-separated shape ids, so "12, 40," yields 12 and 40; only shapes with a positive Id
        /// can match, so an entry that maps to a non-positive value such as the -1 fallback
        /// argument selects nothing.
        /// </summary>
        [Param("Target Shape Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetShapeIds { get; set; }

        [Param("Shape Aggregate Area Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string AreaVariableName { get; set; }

        [Param("Shape Aggregate Area Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string AreaParamName { get; set; }

        /// <summary>
        /// Read case-insensitively by its first letter, so "Yes", "y" or "YES" turn on evaluation
        /// in layout mode and any other value turns it off.
        /// </summary>
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }


        [Param("Found Shape Ids Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string FoundShapeIdsVariableName { get; set; }

        [Param("Found Shape Codes Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string FoundShapeCodesVariableName { get; set; }

        /// <summary>
        /// Receives the number of matched shapes after duplicates are removed, so a shape named by
        /// both id and code counts once.
        /// </summary>
        [Param("Shape Count Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string CountVariableName { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.GetShapeProperties;
        }
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var hasJunk = false;
            var thisRefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out hasJunk);
            // Because && binds tighter than ||, layout mode skips the work when ApplyInLayoutMode
            // does not start with y, or when the host reports SaS and the reference point does not
            // exist for calculation there; every other mode goes on to the lookup.
            if (Mode == SaMode.Layout && (!ApplyInLayoutMode.ToLower().StartsWith("y") || SaRtUtils.GetHostIsSaS()() == true && thisRefPoint.ActualExistsForCalcInSaS() == false))
            {
                //do nothing
            }
            else
            {
                var result = 0.0;
                // Nothing is computed or written unless GetRefPoint set hasJunk; the base geometry
                // call below runs either way.
                if (hasJunk)
                {
                    var allShapes = SaRtUtils.GetAllShapes()();
                    var matches = new List<ISaShapeBase>();
                    var targetIds = TargetShapeIds.Split(",".ToCharArray()).Select(sid => sid.Trim()).Where(sid => !string.IsNullOrWhiteSpace(sid)).Select(sid => sid.TryParseToInt(-1)).ToArray();
                    var targetCodes = TargetShapeCodes.Split(",".ToCharArray()).Select(s => s.Trim()).Where(s => !string.IsNullOrWhiteSpace(s)).ToArray();
                    // When there are no shapes at all, none of the targets is written, so they
                    // keep whatever values they held before.
                    if (allShapes.HasItems())
                    {
                        if (targetIds.HasItems())
                        {
                            var matchingById = allShapes.Where(s => s.Id > 0 && targetIds.Contains(s.Id)).ToArray();
                            if (matchingById.HasItems())
                            {
                                matches.AddRange(matchingById);
                            }
                        }
                        if (targetCodes.HasItems())
                        {
                            // Code matching passes each shape's Codes and the whole target list to
                            // CodeUtilities.ValidateCodes.
                            var matchingByCode = allShapes.Where(s => CodeUtilities.ValidateCodes(s.Codes, targetCodes)).ToArray();
                            if (matchingByCode.HasItems())
                            {
                                matches.AddRange(matchingByCode);
                            }
                        }
                        // A shape found both by id and by code is in matches twice until this
                        // Distinct removes the copy, using the default equality of the shape
                        // objects.
                        matches = matches.Distinct().ToList();
                        // Area is computed only when an area variable or parameter will receive
                        // it; otherwise result stays 0.
                        if (!string.IsNullOrWhiteSpace(AreaParamName) || !string.IsNullOrWhiteSpace(AreaVariableName))
                        {
                            var verts = new List<GMPoint2d>();
                            result = 0.0;
                            foreach (var shp in matches)
                            {
                                verts.Clear();
                                // Each shape's links are ordered into 2D vectors and walked from
                                // the origin, so the vertices are relative to the start; vectors
                                // (2,0),(0,3),(-2,0),(0,-3) give vertices
                                // (0,0),(2,0),(2,3),(0,3),(0,0) and an area of 6.
                                var orderedVectors = BelviRen.Utilities.Geometry.LinkUtilities.OrderLinksToVector2D(shp.GetSaLinks());
                                var cursor = new Point(0, 0);
                                verts.Add(new GMPoint2d(cursor.X, cursor.Y));
                                foreach (var vc in orderedVectors)
                                {
                                    cursor += vc;
                                    verts.Add(new GMPoint2d(cursor.X, cursor.Y));
                                }
                                var shapeArea = 0.0;
                                var cent = new GMPoint2d();
                                var orz = Utils.AreaAndCentroidByPoints(verts.ToArray(), out shapeArea, out cent);
                                // A shape adds area only when AreaAndCentroidByPoints returns 0.
                                // Taking the absolute value lets clockwise and counter-clockwise
                                // outlines both add positive area. A shape that fails adds nothing
                                // but still counts in the shape count.
                                if (orz == 0)
                                {
                                    result += Math.Abs(shapeArea);
                                }
                            }
                        }
                        var myParentSubassembly = GetParentSubassembly();
                        if (!string.IsNullOrWhiteSpace(AreaVariableName))
                        {
                            SaRtUtils.SetVariableValue()(AreaVariableName, result, myParentSubassembly);
                        }
                        if (!string.IsNullOrWhiteSpace(AreaParamName))
                        {
                            SaRtUtils.SetParamValue()(AreaParamName, result, myParentSubassembly);
                        }
                        if (!string.IsNullOrWhiteSpace(CountVariableName))
                        {
                            SaRtUtils.SetVariableValue()(CountVariableName, matches.Count, myParentSubassembly);
                        }
                        if (!string.IsNullOrWhiteSpace(FoundShapeIdsVariableName))
                        {
                            // Ids are joined with commas and no spaces, so shapes 12 and 40 give
                            // "12,40"; with no matches the variable gets an empty string.
                            var matchIds = matches.Select(s => s.Id).Distinct().ToArray();
                            var builder = new StringBuilder();
                            foreach (var id in matchIds)
                            {
                                if (builder.Length > 0)
                                {
                                    builder.Append(",");
                                }
                                builder.Append(id.ToString());
                            }
                            SaRtUtils.SetVariableValue()(FoundShapeIdsVariableName, builder.ToString(), myParentSubassembly);
                            builder.Clear();
                            builder.Length = 0;
                            builder = null;                            
                        }
                        if (!string.IsNullOrWhiteSpace(FoundShapeCodesVariableName))
                        {
                            // Distinct here removes repeated Codes strings, so two shapes with
                            // identical codes add one entry to the comma-joined text.
                            var codes = matches.Select(s => s.Codes).Distinct().ToArray();
                            var builder = new StringBuilder();
                            foreach (var cdz in codes)
                            {
                                if (builder.Length > 0)
                                {
                                    builder.Append(",");
                                }
                                builder.Append(cdz);
                            }
                            SaRtUtils.SetVariableValue()(FoundShapeCodesVariableName, builder.ToString(), myParentSubassembly);
                            builder.Clear();
                            builder.Length = 0;
                            builder = null;                            
                        }
                    }
                }
            }
            // The base class builds the output points whichever branch ran above, and its virtual
            // points are then retyped as Flow_ModifyVariable.
            var bOut = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var p in Points)
                {
                    if (p.IsVirtual)
                    {
                        p.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            return bOut;
        }
        /// <summary>
        /// Reports an error when both target lists are blank, and places it before any errors from
        /// the base class.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var oOut = new List<string>();
            var baseErrors = base.FindErrors();
            if (string.IsNullOrWhiteSpace(TargetShapeCodes) && string.IsNullOrWhiteSpace(TargetShapeIds))
            {
                oOut.Add("You must specify either a target shape codes or id list, or both.");
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                oOut.AddRange(baseErrors);
            }
            return oOut;
        }
        /// <summary>
        /// Lists the trimmed names of every non-blank variable target; the area parameter is
        /// reported separately by GetModifiedParamsImplement.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            var result = new List<string>();
            if (!string.IsNullOrWhiteSpace(AreaVariableName))
            {
                result.Add(AreaVariableName.Trim());
            }
            if (!string.IsNullOrWhiteSpace(CountVariableName))
            {
                result.Add(CountVariableName.Trim());
            }
            if (!string.IsNullOrWhiteSpace(FoundShapeCodesVariableName))
            {
                result.Add(FoundShapeCodesVariableName.Trim());
            }
            if (!string.IsNullOrWhiteSpace(FoundShapeIdsVariableName))
            {
                result.Add(FoundShapeIdsVariableName.Trim());
            }
            return result;
        }
        protected override IEnumerable<string> GetModifiedParamsImplement()
        {
            var results = new List<string>();
            if (!string.IsNullOrWhiteSpace(AreaParamName))
            {
                results.Add(AreaParamName.Trim());
            }
            return results;
        }
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        public override string GetNonGeometryLabelText()
        {
            return "GetShapeProperties()";
        }
    }
}
