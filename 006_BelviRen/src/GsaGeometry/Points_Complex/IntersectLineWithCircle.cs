using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.GsaSubassemblies;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>A geometry that computes the intersection of a line with a circular arc in UV space of a 
    /// cross section subassembly.</summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Intersections")]
    [GeometryTypeCode(GeometryTypeCodeEnum.IntersectLineWithCircle)]
    public class IntersectLineWithCircle : PointGeometryBase
    {
        /// <summary>Initializes a new instance of the IntersectLineWithCircle class.</summary>
        public IntersectLineWithCircle() : base()
        {
            CenterPoint = "-1";
            Radius = "1";
            Point2Id = "-1";
            Point2Codes = string.Empty;
            VariableName = string.Empty;
            Slope = "0.0";
            IsHidden = "Yes";
        }

        #region  --  Calculation Properties  --------------------------------------------------------------------------
        /// <summary>Gets or sets the Center Point of the circle (in UV space).</summary>
        [Param("Center Point Id", ParamAttribute.ParamTypeEnum.PointId, Category = "_References")]
        public string CenterPoint { get; set; }

        /// <summary>Gets or sets the radius of the circle.</summary>
        [Param("Radius", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string Radius { get; set; }
        #endregion        

        #region --  Output Properties  -------------------------------------------------------------------------------
        /// <summary>Gets or sets the Id of the second Intersection point. This is a mirror point of the Id field in the base class.</summary>
        [Param("Intersection Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string Point2Id { get; set; }

        /// <summary>Gets or sets the comma separated list of codes to apply to Point2Id.</summary>
        [Param("Intersection Point 2 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Point2Codes { get; set; }

        /// <summary>Gets or sets the slope of the line.</summary>
        [Param("Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string Slope { get; set; }

        /// <summary>Gets or sets the Name of a variable to which the number of interscections (0, 1 or 2) is returned.</summary>
        [Param("Intersection Point Count Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }
        #endregion

        #region --  Interface Overrides  -----------------------------------------------------------------------------
        /// <summary>Answers the question of whether this geometry can be added to a Link. It cannot.</summary>
        /// <returns>Boolean, always false</returns>
        public override bool AllowAddLink()
        {
            return false;
        }

        /// <summary>Determines whether GetGeometry is implemented (always)</summary>
        /// <returns>True if Default Get Geometry is implemented.</returns>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>Gets the geometric representation of an element.</summary>
        /// <param name="Mode">The mode from which this request is being made. Add statements to your code to check
        /// the value of this flag (Design, Build, Render and PostBack would be handled
        /// differently if geometry for each were different but not for most uses).</param>
        /// <param name="SaRtUtils">A collection of delegates and application scope information for GSA subassemblies.</param>
        /// <param name="Points">The set of points returned from the element.</param>
        /// <param name="Links">The set of Links returned form the element.</param>
        /// <param name="Shapes">The set of shapes returned form the element.</param>
        /// <returns>Always true.</returns>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, 
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, 
            out IEnumerable<ISaShapeBase> Shapes)
        {
            double side = SaRtUtils.GetSide()();
            bool refSuccess = false;
            bool centerPointSuccess = false;
            ISaPointBase sp = SaRtUtils.GetRefPoint()(RefPoint, out refSuccess);
            ISaPointBase cp = SaRtUtils.GetRefPoint()(CenterPoint, out centerPointSuccess);
            ISaPointBase int1 = new SaPointBase();//intercept 1
            ISaPointBase int2 = new SaPointBase();//intercept 2
            int1.Id = int.Parse(PointId);
            int1.GeometryId = this.GeometryId;
            int1.Codes = SaRtUtils.GetParamValue()(PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
            int1.SetGeom(this);
            int1.Exists = false;
            // Both outputs start at the reference point and marked non-existent, so the point list
            // has a defined position even when no intersection is found.
            int1.FromPoint(sp.ToPoint());

            int2.Id = int.Parse(Point2Id);
            int2.GeometryId = this.GeometryId;
            int2.Codes = SaRtUtils.GetParamValue()(Point2Codes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
            int2.SetGeom(this);
            int2.Exists = false;
            int2.FromPoint(sp.ToPoint());
            List<ISaPointBase> Pts = new List<ISaPointBase>();
            Pts.Add(int1);
            Pts.Add(int2);
            Links = null;
            Shapes = null;
            if (refSuccess)//found the ref point we need
            {
                if (centerPointSuccess)
                {
                    double slope = double.PositiveInfinity;
                    double subSlope = 0;
                    if(ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, this.GetParentSubassembly(), 
                        SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out subSlope)){
                        slope = subSlope;
                        slope = slope * side;
                    }

                    subSlope = 0;
                    // A radius that fails to parse stays 0. The line then yields a tangent hit
                    // only when it passes through the centre, and misses otherwise.
                    double rad = 0;
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Radius, this.GetParentSubassembly(), 
                        SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out subSlope))
                    {
                        rad = subSlope;
                    }
                    Vector CpPoint = cp.ToVector();
                    Point PTmCp = sp.ToPoint() - CpPoint;
                    // An infinite slope, which is the default whenever Slope fails to parse, gives
                    // the vertical direction (0,1). Any parsed slope s gives the direction (1,
                    // s·side).
                    Vector d = double.IsInfinity(slope)? new Vector(0,1) : new Vector(1, slope);
                    Point pp2 = Point.Add(PTmCp, d); 
                    // D is the cross product of the centre-relative anchor point and a second
                    // point one step along the direction. The discriminant r²|d|² − D² then
                    // classifies the crossing.
                    double D = PTmCp.X * pp2.Y - pp2.X * PTmCp.Y;
                    double Dr = d.Length;
                    // Example: centre at the origin, anchor at (0,0), slope 0 and radius 2 give d
                    // = (1,0) and D = 0, so the discriminant is 4. That yields the roots (2,0) and
                    // (−2,0).
                    double discriminant = rad * rad * Dr * Dr - D * D;
                    // The count written to the variable is 0, 1 or 2. It stays 0 when either
                    // reference point is missing only because the variable is never written in
                    // that case.
                    int varVal = 0;
                    if (discriminant >= 0)
                    {
                        if (discriminant == 0)
                        {
                            varVal = 1;
                        }
                        else
                        {
                            varVal = 2;
                        }
                        // Treating a zero y component as +1 keeps the two roots distinct for
                        // horizontal lines.
                        double sgnY = d.Y < 0 ? -1 : 1;
                        double ix = ((D * d.Y) + (sgnY * d.X * Math.Sqrt(discriminant))) / (Dr * Dr);
                        double iy = ((-1 * D * d.X) + (Math.Abs(d.Y) * Math.Sqrt(discriminant))) / (Dr * Dr);

                        double ix2 = ((D * d.Y) - (sgnY * d.X * Math.Sqrt(discriminant))) / (Dr * Dr);
                        double iy2 = ((-1 * D * d.X) - (Math.Abs(d.Y) * Math.Sqrt(discriminant))) / (Dr * Dr);
                        Point p1 = new Point(ix, iy) + CpPoint;
                        Point p2 = new Point(ix2, iy2) + CpPoint;
                        // Both points are marked existing even for a tangent line, where they
                        // coincide. Callers must use the count variable to tell one crossing from
                        // two.
                        int1.Exists = true;
                        int1.FromPoint(p1);
                        int2.Exists = true;
                        int2.FromPoint(p2);
                    }
                    // The variable is written only when both reference points resolved. Otherwise
                    // it keeps its previous value.
                    SaRtUtils.SetVariableValue()(VariableName, varVal, this.GetParentSubassembly());
                }
            }
            Points = Pts;
            return true;
        }

        /// <summary>Answers the question of whether to exclude all automatically produced value export points.</summary>
        /// <returns>True if you want to exclude all auto value export points from the Point output set.</returns>
        public override bool ExcludeOutputParams()
        {
            return true;
        }

        /// <summary>Gets the PropertyGridDisplayName for properties that get a new name.</summary>
        /// <param name="propertyName">Name of the property being examined.</param>
        /// <param name="NewDisplayName">The name of the property as it should show in Property Grids.</param>
        /// <returns>True if property needs to be renamed in Property Grids, false otherwise.</returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = String.Empty;
            if (propertyName == "PointId")
            {
                NewDisplayName = "Intersection Point 1 Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Intersection Point 1 Codes";
            }
            else
            {
                base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
            }
            return NewDisplayName != String.Empty;
        }

        /// <summary>Determines if the GetMyPointText method is overridden.</summary>
        /// <returns>True if the GetMyPointText method is overridden.</returns>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>Gets the ids of both intersection points.</summary>
        /// <returns>List of string of all point ids.</returns>
        public override List<string> GetMyPointIds()
        {
            // The base class point ids are not included. Only the two intersection points belong
            // to this geometry.
            return (new string[] { PointId, Point2Id }).ToList();
        }

        /// <summary>Set Ids for all points based on the passed in seed.</summary>
        /// <param name="seed">The number to start with.</param>
        public override void SetMyPointIds(int seed)
        {
            this.PointId = seed.ToString();
            Point2Id = (seed + 1).ToString();
        }

        /// <summary>Offset Point Ids(if needed) based on the provided parameters.</summary>
        /// <param name="Offset">Value to be added to Id.</param>
        /// <param name="StartAt">Bottom limit.</param>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int Pt2 = -1;
            if (int.TryParse(Point2Id, out Pt2))
            {
                if (Pt2 >= StartAt)
                {
                    Pt2 += Offset;
                    // Point2Id is shifted on its own and the base class then shifts PointId, so
                    // the two ids are not forced to stay consecutive.
                    Point2Id = Pt2.ToString();
                }
            }
            base.OffsetPointIds(Offset, StartAt);
        }

        /// <summary>Gets the Label Display Text for a point identified by the point Id and passed in by value.</summary>
        /// <param name="Id">The ID of the point for which we want the value.</param>
        /// <returns>A label string.</returns>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            if (Id == this.PointId)
            {
                System.Text.StringBuilder p = new System.Text.StringBuilder();
                p = p.Append("(" + this.PointId + ")");
                if (this.PointCodes.Trim() != String.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.PointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    p = p.Append(" Codes: " + codes);
                }
                retVal = p.ToString();
                p.Length = 0;
                p = null;
            }
            else if (Id == this.Point2Id)
            {
                System.Text.StringBuilder p = new System.Text.StringBuilder();
                p = p.Append("(" + this.Point2Id + ")");
                if (this.Point2Codes.Trim() != String.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.Point2Codes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    p = p.Append(" Codes: " + codes);
                }
                retVal = p.ToString();
                p.Length = 0;
                p = null;
            }
            return retVal;
        }

        /// <summary>Gets the type code of the geometry. Cannot be static because we need it for polymorphism.</summary>
        /// <returns>A GeometryTypeCodeEnum representing my type code.</returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntersectLineWithCircle;
        }
        #endregion
    }
}
