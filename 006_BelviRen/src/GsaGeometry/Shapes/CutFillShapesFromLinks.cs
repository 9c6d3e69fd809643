/*
 * Builds cut and fill shapes for the current cross-section by comparing datum links against
 * surface links. GetGeometry first collects datum links by id list and by code match. Only if at
 * least one is found does it collect surface links the same way. It then turns every consecutive
 * point pair into a section segment tagged DATUM or SURFACE at the current station and hands the
 * set to a SectionAreaManager. Each end-area polygon it returns is walked edge by edge into links
 * and points, and each shape gets the resolved cut or fill codes.
 */
namespace BelviRen.GsaGeometry.Shapes
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;

    using MideLia.Enumerations;

    using BelviRen.Enumerations;
    using BelviRen.GsaGeometry.Distributions;
    using BelviRen.GsaGeometry.Links;
    using BelviRen.GsaGeometry.Sections;
    using BelviRen.SaGeometryBase;
    using BelviRen.Utilities;
    using BelviRen.Utilities.BaseGeometry;
    using BelviRen.Utilities.Geometry.Polygons;

    using static BelviRen.GsaGeometry.GsaGeometryHelper;

    /// <summary>
    /// The class holds only the six string parameters; all output is rebuilt from the runtime's
    /// links on each GetGeometry call.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.CutFillShapesFromLinks)]
    [GeometrySubcategory("Calculated Shapes")]
    // <summary>
    // This class creates Shape that reprsent the dig area above and below
    // the suface.
    // </summary>
    public class CutFillShapesFromLinks : ShapeGeometryBase
    {
        /// <summary>
        /// Empty strings make every IsNullOrWhiteSpace check in GetGeometry treat the parameter as
        /// unset.
        /// </summary>
        public CutFillShapesFromLinks()
        {
            this.TargetDatumLinkCodes = string.Empty;
            this.TargetDatumLinkIds = string.Empty;
            this.TargetSurfaceLinkCodes = string.Empty;
            this.TargetSurfaceLinkIds = string.Empty;
            this.CutShapeCodes = string.Empty;
            this.FillShapeCodes = string.Empty;
        }

        /// <summary>
        /// Matched against each existing link's codes through LinkUtilities.ValidateLinkCodes.
        /// </summary>
        [Param("Target Datum Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetDatumLinkCodes
        {
            get;
            set;
        }

        /// <summary>
        /// Comma-separated ids; entries that fail int parsing or are negative are dropped, so "3,
        /// x, 7" yields links 3 and 7.
        /// </summary>
        [Param("Target Datum Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetDatumLinkIds
        {
            get;
            set;
        }

        /// <summary>
        /// Used exactly like the datum codes, but only after at least one datum link was found.
        /// </summary>
        [Param("Target Surface Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetSurfaceLinkCodes
        {
            get;
            set;
        }

        [Param("Target Surface Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetSurfaceLinkIds
        {
            get;
            set;
        }

        /// <summary>
        /// Passed through the runtime GetParamValue lookup, and the result is assigned to every
        /// shape whose section code is CUT.
        /// </summary>
        [Param("Cut Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string CutShapeCodes
        {
            get;
            set;
        }

        /// <summary>
        /// Resolved the same way and assigned to every shape whose code is anything other than CUT.
        /// </summary>
        [Param("Fill Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string FillShapeCodes
        {
            get;
            set;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.CutFillShapesFromLinks;
        }

        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            // flag is never changed, so the method returns true on every path; the out values stay
            // null when nothing is produced.
            bool flag = true;
            Points = null;
            Links = null;
            Shapes = null;
            // Holds datum links from both sources; a link matched by id and by code is added twice
            // and yields duplicate DATUM segments.
            List<ISaLinkBase> list = new List<ISaLinkBase>();

            if (!string.IsNullOrWhiteSpace(this.TargetDatumLinkIds))
            {
                string[] strIDs = this.TargetDatumLinkIds.Split(",".ToCharArray());
                int[] ids = strIDs.Select(id => this.GetIdFromString(id)).Where(id => id >= 0).ToArray();

                // GetLink() returns a lookup delegate that takes the id as a string. The query is
                // lazy, so Count() and AddRange each run the lookups again.
                IEnumerable<ISaLinkBase> datumLinks = ids.Select(id => SaRtUtils.GetLink()(id.ToString()))
                                                         .Where(lnk => lnk != null && lnk.Exists);

                if (datumLinks.Count() > 0)
                {
                    list.AddRange(datumLinks);
                }
            }

            if (!string.IsNullOrWhiteSpace(this.TargetDatumLinkCodes))
            {
                // GetAllLinks()() returns every link in the runtime, which is then filtered to
                // existing links whose codes match.
                IEnumerable<ISaLinkBase> datumLinks = SaRtUtils.GetAllLinks()().Where(lnk => lnk.Exists && LinkUtilities.ValidateLinkCodes(lnk.Codes, this.TargetDatumLinkCodes));
                if (datumLinks.Count() > 0)
                {
                    list.AddRange(datumLinks);
                }
            }

            if (list.HasItems())
            {
                Bounds datumBounds = new Bounds();
                list.ForEach(l => l.GetAllPoints().ToList().ForEach(p => datumBounds.Update(p.ToPoint())));

                // Surface links are gathered like the datum links, by id list then by code, again
                // without removing duplicates.
                List<ISaLinkBase> surfaceLinks = new List<ISaLinkBase>();
                if (!string.IsNullOrWhiteSpace(this.TargetSurfaceLinkIds))
                {
                    string[] strIDs = this.TargetSurfaceLinkIds.Split(",".ToCharArray());
                    int[] ids = strIDs.Select(id => this.GetIdFromString(id)).Where(id => id >= 0).ToArray();

                    IEnumerable<ISaLinkBase> targetLinks = ids.Select(id => SaRtUtils.GetLink()(id.ToString()))
                                                             .Where(lnk => lnk != null && lnk.Exists);

                    if (targetLinks.Count() > 0)
                    {
                        surfaceLinks.AddRange(targetLinks);
                    }
                }

                if (!string.IsNullOrWhiteSpace(this.TargetSurfaceLinkCodes))
                {
                    IEnumerable<ISaLinkBase> targetLinks = SaRtUtils.GetAllLinks()().Where(lnk => lnk.Exists && LinkUtilities.ValidateLinkCodes(lnk.Codes, this.TargetSurfaceLinkCodes));

                    if (targetLinks.Count() > 0)
                    {
                        surfaceLinks.AddRange(targetLinks);
                    }
                }

                SectionAreaManager sectionManager = new SectionAreaManager();
                cfSectionData section = new cfSectionData();
                // The station becomes X of every 3D point, offset becomes Y and elevation Z, so
                // all segments lie in one cross-section plane.
                double m_currentStation = SaRtUtils.GetCurrentStation().Invoke();
                SectionLinkDataList sectionLinks = new SectionLinkDataList();
                // A link with n points gives n-1 segments and a single-point link gives none. The
                // DATUM tag marks the segment's role for the area manager.
                foreach (ISaLinkBase l in from l in list where l.Exists select l)
                {
                    IEnumerable<ISaPointBase> points = l.GetAllPoints();
                    for (int i = 1; i < points.Count(); i++)
                    {
                        ISaPointBase p1 = points.ElementAt(i - 1);
                        ISaPointBase p2 = points.ElementAt(i);

                        SectionLinkData referenceLink = new SectionLinkData(
                            new GMPoint3d(m_currentStation, p1.Offset, p1.Elevation),
                            new GMPoint3d(m_currentStation, p2.Offset, p2.Elevation),
                            section,
                            "DATUM");

                        sectionLinks.Add(referenceLink);
                    }
                }

                // Same segment building as the datum loop, tagged SURFACE.
                foreach (ISaLinkBase l in from l in surfaceLinks where l.Exists select l)
                {
                    IEnumerable<ISaPointBase> points = l.GetAllPoints();
                    for (int i = 1; i < points.Count(); i++)
                    {
                        ISaPointBase p1 = points.ElementAt(i - 1);
                        ISaPointBase p2 = points.ElementAt(i);

                        SectionLinkData row = new SectionLinkData(
                            new GMPoint3d(m_currentStation, p1.Offset, p1.Elevation),
                            new GMPoint3d(m_currentStation, p2.Offset, p2.Elevation),
                            section,
                            "SURFACE");

                        sectionLinks.Add(row);
                    }
                }

                // With no segments at all, Shapes is left null.
                if (sectionLinks.HasItems())
                {
                    section.Links = sectionLinks;
                    List<SaShapeBase> shapes = new List<SaShapeBase>();

                    // section.Shapes is read right after this call, so the area manager is where
                    // the shape data enters the section.
                    sectionManager.ComputeSectionEndAreaPolygons(section);

                    if (section.Shapes.HasItems())
                    {
                        // The side, the parent subassembly, the point getter and int.MaxValue go
                        // with each code string into the parameter lookup.
                        double side = SaRtUtils.GetSide().Invoke();

                        string cutCodesArePoints = SaRtUtils.GetParamValue().Invoke(
                            this.CutShapeCodes,
                            this.GetParentSubassembly(),
                            SaRtUtils.GetPoint(),
                            int.MaxValue,
                            side);

                        string fillCodesArePoints = SaRtUtils.GetParamValue().Invoke(
                            this.FillShapeCodes,
                            this.GetParentSubassembly(),
                            SaRtUtils.GetPoint(),
                            int.MaxValue,
                            side);

                        List<SaLinkBase> shapeLinks = new List<SaLinkBase>();
                        List<SaPointBase> shapePoints = new List<SaPointBase>();
                        foreach (SectionShapeData shapeDatum in section.Shapes)
                        {
                            List<SaPointBase> points = new List<SaPointBase>();
                            SaShapeBase shape = new SaShapeBase();
                            // Only an exact "CUT" code gets the cut codes.
                            shape.Codes = (shapeDatum.Code == "CUT") ? cutCodesArePoints : fillCodesArePoints;
                            shape.GeometryId = this.GeometryId;
                            shape.Id = -999;

                            List<ISaLinkBase> newLinks = new List<ISaLinkBase>();

                            // A shape that is not end-area data, or has an empty polygon, gets no
                            // links but is still added to the output.
                            SectionEndAreaShapeData endArea = shapeDatum as SectionEndAreaShapeData;
                            if (endArea.IsNotNull() && endArea.EndAreaPolygon.Points.HasItems())
                            {
                                int nPts = endArea.EndAreaPolygon.Points.Count();
                                int extraPts = 0;
                                // Walks every polygon edge, wrapping the last point to index 0 to
                                // close the ring. When an edge is 1e-05 or shorter it is skipped
                                // and extraPts grows, so the next edge starts from the last kept
                                // point. For points A, B, B', C with B' next to B, the loop makes
                                // A-B, skips B-B', then makes B-C (index 3-1-1=1) and C-A.
                                for (int i = 1; i <= nPts; i++)
                                {
                                    GMPoint2d pt = endArea.EndAreaPolygon.Points.ElementAt(i - 1 - extraPts);
                                    Point pt0 = new Point(pt.X, pt.Y);
                                    GMPoint2d pnt = endArea.EndAreaPolygon.Points.ElementAt(i == nPts ? 0 : i);
                                    Point pt1 = new Point(pnt.X, pnt.Y);

                                    // Euclidean length of the difference vector in
                                    // offset/elevation units.
                                    if ((pt1 - pt0).Length > 1e-05)
                                    {
                                        extraPts = 0;

                                        List<SaPointBase> backgroundCreatedSaPoints = points;
                                        // points is only changed through this call, so the points
                                        // ToSaLink creates are collected in it and later added to
                                        // the output.
                                        SaLinkBase linkFromPointToPoint = SectionLinkDataUtilites.ToSaLink(pt0, pt1, -999, this.GeometryId, backgroundCreatedSaPoints, string.Empty);
                                        newLinks.Add(linkFromPointToPoint);
                                    }
                                    else
                                    {
                                        extraPts = extraPts + 1;
                                    }
                                }
                            }

                            if (newLinks.HasItems())
                            {
                                shape.SetSaLinks(newLinks);
                                // Links from every shape are also gathered into the single Links
                                // output.
                                shapeLinks.AddRange(newLinks.ToArray().Cast<SaLinkBase>());
                            }

                            newLinks = null;

                            if (points.HasItems())
                            {
                                shapePoints.AddRange(points);
                            }

                            points = null;
                            shapes.Add(shape);
                        }

                        if (shapePoints.HasItems())
                        {
                            // Each point is tied to this geometry once, after all shapes have been
                            // built.
                            shapePoints.ForEach(p => p.SetGeom(this));
                            Points = shapePoints;
                        }

                        if (shapeLinks.HasItems())
                        {
                            Links = shapeLinks;
                        }

                        shapePoints = null;
                        shapeLinks = null;
                    }

                    // Set whenever segments existed, so it can be an empty list if the area
                    // manager produced no shapes.
                    Shapes = shapes;
                }
            }

            return flag;
        }

        /// <summary>
        /// Returns -1 for unparsable text; because callers drop negatives, a literal negative id is
        /// discarded too.
        /// </summary>
        private int GetIdFromString(string id)
        {
            int parsedId = -1;
            if (!int.TryParse(id, out parsedId))
            {
                parsedId = -1;
            }

            return parsedId;
        }

        public override bool UseGetLabelText()
        {
            return false;
        }

        /// <summary>
        /// Tells the host that GetGeometry supplies this geometry's output.
        /// </summary>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Adds no checks of its own; it copies the base errors into a new list, which stays empty
        /// if the base returns null.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> list = new List<string>();
            IEnumerable<string> enumerable = base.FindErrors();
            if (enumerable.IsNotNull() && enumerable.Count() > 0)
            {
                list.AddRange(enumerable);
            }

            return list;
        }
    }
}
