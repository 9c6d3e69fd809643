namespace BelviRen.GsaGeometry.Points_Complex
{
    using BelviRen.Enumerations;
    using BelviRen.GsaGeometry;
    using BelviRen.SaGeometryBase;

    using System.Linq;
    using System.Xml.Serialization;
    using System.Collections.Generic;
    using System.Text;
    using System.Windows;
    using System;

    /// <summary>
    /// Subassembly Point derived from IntersectBase that adds an additional reference point to build a slope from to intersect with.
    /// </summary>
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition), GeometryTypeCode(GeometryTypeCodeEnum.IntersectSlopesFromPoints), GeometrySubcategory("Slope")]
    public class IntersectSlopesFromPoints : IntersectBase
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public IntersectSlopesFromPoints()
        {
            this.Link1Id = "-1";
            this.Link2Id = "-1";
            this.IncludeLinks = "Yes";
            this.Link1EndPt = "-1";
            this.Link2EndPt = "-1";
            this.Link1Codes = String.Empty;
            this.Link2Codes = String.Empty;
        }

        /// <summary>
        /// Return a list of points this geometry uses in its geometry creation algorithm
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> GetMyRefPointIds()
        {
            var basePts = base.GetMyRefPointIds();
            return basePts.Union(new string[] { Link1EndPt, Link2EndPt });
        }

        /// <summary>
        /// Change the property display name in gse links options to be more meaningful.
        /// </summary>
        /// <param name="propertyName">The property name(Code) for which to change the displayed label</param>
        /// <param name="NewDisplayName">The friendly label name</param>
        /// <returns>true if the property name is to be overridden</returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = String.Empty;
            if (propertyName == "RefPoint")
            {
                // Shown as link start points since RefPoint and RefPoint2 start the two lines
                // being intersected.
                NewDisplayName = "Link1StartPt";
            }
            else if (propertyName == "RefPoint2")
            {
                NewDisplayName = "Link2StartPt";
            }
            return (NewDisplayName != String.Empty);
        }

        /// <summary>
        /// Link 1 end point reference, used to calculate slope1 for the intersect calc.
        /// </summary>
        [Param("Link1EndPt", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string Link1EndPt
        {
            get;
            set;
        }

        /// <summary>
        /// Link 2 end point reference, used to calculate slope2 for the intersect calc.
        /// </summary>
        [Param("Link2EndPt", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string Link2EndPt
        {
            get;
            set;
        }

        /// <summary>
        /// Option to include links
        /// </summary>
        [Param("IncludeLinks", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string IncludeLinks
        {
            get;
            set;
        }

        /// <summary>
        /// Codes
        /// </summary>
        [Param("Link1 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Link1Codes
        {
            get;
            set;
        }

        /// <summary>
        /// Codes
        /// </summary>
        [Param("Link2 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Link2Codes
        {
            get;
            set;
        }

        /// <summary>
        /// Id
        /// </summary>
        [Param("Link1Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string Link1Id
        {
            get;
            set;
        }

        /// <summary>
        /// Id
        /// </summary>
        [Param("Link2Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string Link2Id
        {
            get;
            set;
        }

        /// <summary>
        /// Return a list of link Ids that this geometry may use, for use in determining links needed from a calling subassembly.
        /// </summary>
        /// <returns></returns>
        public override List<string> GetMyLinkIds()
        {
            return new string[] { Link1Id, Link2Id }.ToList();
        }

        /// <summary>
        /// Set link Ids from a starting seed point
        /// </summary>
        /// <param name="seed">start seed</param>
        public override void SetMyLinkIds(int seed)
        {
            // Link ids are allocated as a consecutive pair from the seed, e.g. seed 12 gives links
            // 12 and 13.
            this.Link1Id = seed.ToString();
            this.Link2Id = (seed + 1).ToString();
        }

        /// <summary>
        /// offset our created link ids.
        /// </summary>
        /// <param name="Offset"></param>
        /// <param name="StartAt"></param>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int id = -1;
            // Only ids at or above StartAt shift, e.g. Offset 10 and StartAt 5 turn 7 into 17 and
            // leave 3; non-numeric ids are left as they are.
            if (int.TryParse(this.Link1Id, out id) && id >= StartAt) { id += Offset; this.Link1Id = id.ToString(); }
            if (int.TryParse(this.Link2Id, out id) && id >= StartAt) { id += Offset; this.Link2Id = id.ToString(); }
        }

        /// <summary>
        /// True when the geometry PRE-requisite geometries exist
        /// </summary>
        /// <returns></returns>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Fix any calculated angle to a generic -180 to +180 deg angle
        /// </summary>
        /// <param name="angle">angle to fix</param>
        /// <returns></returns>
        private double FixAngle(double angle)
        {
            //fix the slopeAngle to fall between -180 and 180 degrees
            if (Math.Abs(angle) > 180.0)
            {
                // Steps by 180, not 360, because a line's slope repeats every 180 degrees; e.g.
                // 400 becomes 220 then 40.
                do
                {
                    if (angle < 0)
                    {
                        angle = angle + 180;
                    }
                    else
                    {
                        angle = angle - 180;
                    }
                } while (Math.Abs(angle) > 180.0);
            }
            return angle;
        }

        /// <summary>
        /// Method to return the Points and Links created by this subassemblyPoint.
        /// </summary>
        /// <param name="Mode">gseLayout or gseRegenerate</param>
        /// <param name="SaRtUtils">Delegate container for Cal3D Framework helper methods</param>
        /// <param name="Points">Enumeration of Points created.</param>
        /// <param name="Links">Enumeration of Links created.</param>
        /// <param name="Shapes">Enumeration of Shapes created.</param>
        /// <returns>bool</returns>
        public override bool GetGeometry(
            SaMode Mode,
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            //Object Construction
            double slopeAngle1 = Properties.Settings.Default.DefaultSlope;
            double slopeAngle2 = Properties.Settings.Default.DefaultSlope;

            Boolean RefPointExists = false;
            ISaPointBase refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out RefPointExists);

            Boolean RefPoint2Exists = false;
            ISaPointBase refPoint2 = SaRtUtils.GetRefPoint()(this.RefPoint2, out RefPoint2Exists);

            Boolean Link1EndPtExists = false;
            ISaPointBase link1ept = SaRtUtils.GetRefPoint()(this.Link1EndPt, out Link1EndPtExists);

            Boolean Link2EndPtExists = false;
            ISaPointBase link2ept = SaRtUtils.GetRefPoint()(this.Link2EndPt, out Link2EndPtExists);

            ISaPointBase pt_p0 = new SaPointBase();
            System.Windows.Point pt = new System.Windows.Point();

            double normal = SaRtUtils.GetSide()();
            if (Mode == SaMode.gseLayout || (RefPointExists && RefPoint2Exists && Link1EndPtExists && Link2EndPtExists))
            {
                double test_x = refPoint.Offset - link1ept.Offset;
                double test_y = refPoint.Elevation - link1ept.Elevation;
                // A vertical line gets a large finite slope of 99999 with the sign of the rise. If
                // both points coincide, 0 divided by 0 gives NaN.
                slopeAngle1 = (test_x == 0) ? (99999 * (test_y / Math.Abs(test_y))) : (test_y / test_x);

                test_x = refPoint2.Offset - link2ept.Offset;
                test_y = refPoint2.Elevation - link2ept.Elevation;
                slopeAngle2 = (test_x == 0) ? (99999 * (test_y / Math.Abs(test_y))) : (test_y / test_x);

                // Each line passes through its start point with the slope taken from start to end,
                // so the end points fix only direction.
                bool foundIntersection = GsaGeometryHelper.IntersectLines(refPoint.ToPoint(), refPoint2.ToPoint(), slopeAngle1, slopeAngle2, out pt);

                if (!foundIntersection)
                {
                    // When the lines do not meet, such as parallel slopes, the point falls back to
                    // offset 0, elevation 0 while still marked as existing if all references
                    // exist.
                    pt = new System.Windows.Point();
                }
            }
            else //Dynamic Inserts
            {
                pt.X = refPoint.Offset;
                pt.Y = refPoint.Elevation;
            }

            pt_p0.Offset = pt.X;
            pt_p0.Elevation = pt.Y;
            pt_p0.Id = Int32.Parse(this.PointId);
            pt_p0.GeometryId = this.GeometryId;
            pt_p0.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), normal);
            pt_p0.SetGeom(this);
            // Existence depends only on the four reference points, not on whether the lines met.
            pt_p0.Exists = (RefPointExists && RefPoint2Exists && Link1EndPtExists && Link2EndPtExists) ? true : false;

            Points = new ISaPointBase[] { pt_p0 };

            //create the link from refPoint to target point
            Vector v0 = refPoint.ToPoint() - pt_p0.ToPoint();
            Vector v1 = link1ept.ToPoint() - pt_p0.ToPoint();

            // Each link starts from whichever of its two defining points is nearer the
            // intersection, so it never overlaps the segment between start and end.
            ISaPointBase l1_p0 = (v0.Length < v1.Length) ? refPoint : link1ept;

            SaLinkBase sa_link1 = new SaLinkBase();
            sa_link1.Id = Int32.Parse(this.Link1Id);
            sa_link1.GeometryId = this.GeometryId;
            sa_link1.Codes = SaRtUtils.GetParamValue()(this.Link1Codes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), normal);
            // Link 1 runs toward the new point and link 2 away from it, so the pair reads as one
            // path through the intersection.
            sa_link1.P0 = l1_p0;
            sa_link1.P1 = pt_p0;

            l1_p0 = null;
            //create the link from refPoint2 to target point
            SaLinkBase sa_link2 = new SaLinkBase();
            v0 = refPoint2.ToPoint() - pt_p0.ToPoint();
            v1 = link2ept.ToPoint() - pt_p0.ToPoint();
            l1_p0 = (v0.Length < v1.Length) ? refPoint2 : link2ept;

            sa_link2.Id = Int32.Parse(this.Link2Id);
            sa_link2.GeometryId = this.GeometryId;
            sa_link2.Codes = SaRtUtils.GetParamValue()(this.Link2Codes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), normal);
            sa_link2.P0 = pt_p0;
            sa_link2.P1 = l1_p0;

            // Links are always returned so their ids stay reserved; they are only hidden when
            // IncludeLinks is not "Yes" (any case) or a reference point is missing.
            if (this.IncludeLinks.ToUpper() != "YES" || !(RefPointExists && RefPoint2Exists && Link1EndPtExists && Link2EndPtExists))
            {
                sa_link1.Exists = false;
                sa_link2.Exists = false;
            }

            Links = new SaLinkBase[] { sa_link1, sa_link2 };
            Shapes = null;

            return true;
        }

        /// <summary>
        /// Method to return the desired code
        /// </summary>
        /// <returns></returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntersectSlopesFromPoints;
        }

        /// <summary>
        /// True if inherited method
        /// </summary>
        /// <returns></returns>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Get custom label text for a link from a subassembly
        /// </summary>
        /// <param name="Id">Number assigned by subassembly definition for which to return link name.</param>
        /// <param name="GetPointCodesMethod">Delegate to return codes for any given point</param>
        /// <returns></returns>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string s = String.Empty;
            StringBuilder sb = null;
            // Ids are compared as strings, so "07" does not match link 7; an unknown id yields an
            // empty label.
            if (Id == this.Link1Id)
            {
                sb = new StringBuilder();
                sb = sb.Append(String.Format("[{0}]", Link1Id));
                if (this.Link1Codes.Trim() != String.Empty)
                {
                    string strCodes = GsaGeometryHelper.GetParamValueGseLayout(this.Link1Codes, this.GetParentSubassembly(), null, GetPointCodesMethod);
                    sb = sb.Append(String.Format(" Codes: {0}", strCodes));
                }
                s = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.Link2Id)
            {
                sb = new StringBuilder();
                sb = sb.Append(String.Format("[{0}]", Link2Id));
                if (this.Link2Codes.Trim() != String.Empty)
                {
                    string strCodes = GsaGeometryHelper.GetParamValueGseLayout(this.Link2Codes, this.GetParentSubassembly(), null, GetPointCodesMethod);
                    sb = sb.Append(String.Format(" Codes: {0}", strCodes));
                }
                s = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return s;
        }
    }
}
