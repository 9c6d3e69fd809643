// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Alignment (see stubs/Civil3D): a horizontal alignment built from
// its start point, start direction and a run of tangents and circular curves, with station and offset both ways and the
// superelevation cross slopes by station. In the drawing file:
//   <Alignment name="CL" start="1000,5000" direction="90" startStation="0">   (direction: degrees from the X axis)
//     <tangent length="200" /> <curve radius="300" length="150" turn="left" />
//     <superelevation station="0" RightOutLaneCrossSlope="-0.02" LeftOutLaneCrossSlope="-0.02" />
//   </Alignment>
// Offsets are positive to the right of the direction of travel.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Alignment : Entity
    {
        private readonly List<XElement> elements = new List<XElement>();
        private readonly List<KeyValuePair<double, Dictionary<SuperelevationCrossSegmentType, double>>> superelevation =
            new List<KeyValuePair<double, Dictionary<SuperelevationCrossSegmentType, double>>>();

        public Point3d Start { get; set; }
        public double Direction { get; set; }
        public double StartingStation { get; set; }
        public double Length => Pieces().Sum(p => p[3]);
        public double EndingStation => StartingStation + Length;

        /// <summary>The station as text, hundreds before the '+' (1050.5 gives "10+50.50"); the stand-in's alignments hold
        /// no station equations, so the station is the distance along from StartingStation.</summary>
        public string GetStationStringWithEquations(double rawStation)
        {
            double rounded = Math.Round(Math.Abs(rawStation), 2);
            double hundreds = Math.Floor(rounded / 100);
            return (rawStation < 0 ? "-" : "") + hundreds.ToString("0", CultureInfo.InvariantCulture) + "+" +
                   (rounded - hundreds * 100).ToString("00.00", CultureInfo.InvariantCulture);
        }

        /// <summary>Each tangent or curve: start point, start heading (radians), length, and signed curvature (1/radius,
        /// positive turning left).</summary>
        private List<double[]> Pieces()
        {
            var pieces = new List<double[]>();
            double x = Start.X, y = Start.Y, heading = Direction * Math.PI / 180;
            foreach (XElement e in elements)
            {
                double length = (double)e.Attribute("length");
                double k = e.Name == "tangent" ? 0 : ((string)e.Attribute("turn") == "right" ? -1 : 1) / (double)e.Attribute("radius");
                pieces.Add(new[] { x, y, heading, length, k });
                Along(pieces[pieces.Count - 1], length, out x, out y, out heading);
            }
            return pieces;
        }

        /// <summary>The point and heading a distance s along one piece.</summary>
        private static void Along(double[] piece, double s, out double x, out double y, out double heading)
        {
            double k = piece[4];
            heading = piece[2] + k * s;
            if (k == 0)
            {
                x = piece[0] + s * Math.Cos(piece[2]);
                y = piece[1] + s * Math.Sin(piece[2]);
            }
            else
            {
                x = piece[0] + (Math.Sin(heading) - Math.Sin(piece[2])) / k;
                y = piece[1] - (Math.Cos(heading) - Math.Cos(piece[2])) / k;
            }
        }

        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            double along = station - StartingStation;
            List<double[]> pieces = Pieces();
            if (pieces.Count == 0 || along < -1e-9 || along > Length + 1e-9)
                throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "station " + station + " is not on alignment " + Name);
            foreach (double[] piece in pieces)
            {
                if (along <= piece[3] + 1e-9 || piece == pieces[pieces.Count - 1])
                {
                    Along(piece, Math.Max(0, Math.Min(piece[3], along)), out double x, out double y, out double heading);
                    easting = x + offset * Math.Sin(heading);
                    northing = y - offset * Math.Cos(heading);
                    return;
                }
                along -= piece[3];
            }
        }

        /// <summary>As above, with the alignment's bearing there (radians clockwise from north, 0 to 2 pi).</summary>
        public void PointLocation(double station, double offset, double tolerance, ref double easting, ref double northing, ref double bearing)
        {
            PointLocation(station, offset, ref easting, ref northing);
            double along = station - StartingStation;
            List<double[]> pieces = Pieces();
            foreach (double[] piece in pieces)
            {
                if (along <= piece[3] + 1e-9 || piece == pieces[pieces.Count - 1])
                {
                    Along(piece, Math.Max(0, Math.Min(piece[3], along)), out double _, out double _, out double heading);
                    bearing = Math.PI / 2 - heading;
                    bearing -= 2 * Math.PI * Math.Floor(bearing / (2 * Math.PI));
                    return;
                }
                along -= piece[3];
            }
        }

        /// <summary>Station and offset of a plan point; it must lie square to the alignment between its ends.</summary>
        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            double best = double.MaxValue, before = 0;
            bool found = false;
            foreach (double[] piece in Pieces())
            {
                double s;
                if (piece[4] == 0) s = (easting - piece[0]) * Math.Cos(piece[2]) + (northing - piece[1]) * Math.Sin(piece[2]);
                else
                {
                    double r = 1 / piece[4], cx = piece[0] - r * Math.Sin(piece[2]), cy = piece[1] + r * Math.Cos(piece[2]);
                    double a0 = Math.Atan2(piece[1] - cy, piece[0] - cx), a = Math.Atan2(northing - cy, easting - cx);
                    double sweep = (a - a0) * Math.Sign(r);
                    sweep -= 2 * Math.PI * Math.Floor((sweep + Math.PI) / (2 * Math.PI));
                    s = sweep * Math.Abs(r);
                }
                if (s >= -1e-9 && s <= piece[3] + 1e-9)
                {
                    Along(piece, s, out double x, out double y, out double heading);
                    double distance = Math.Sqrt((easting - x) * (easting - x) + (northing - y) * (northing - y));
                    if (distance < best)
                    {
                        best = distance;
                        found = true;
                        station = StartingStation + before + s;
                        offset = (easting - x) * Math.Sin(heading) - (northing - y) * Math.Cos(heading);
                    }
                }
                before += piece[3];
            }
            if (!found) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "point " + easting + "," + northing + " is beyond alignment " + Name);
        }

        /// <summary>The sample line groups on this alignment.</summary>
        public ObjectIdCollection GetSampleLineGroupIds() =>
            new ObjectIdCollection(Refs.ModelSpace<SampleLineGroup>(Database).Where(g => g.AlignmentId == ObjectId).Select(g => g.ObjectId).ToArray());

        public void StationOffset(double easting, double northing, double tolerance, ref double station, ref double offset) =>
            StationOffset(easting, northing, ref station, ref offset);

        /// <summary>A polyline of the alignment's path added to the drawing's current space; its id.</summary>
        public ObjectId GetPolyline()
        {
            Polyline pline = ToPolyline();
            pline.Layer = Layer;
            return ((BlockTableRecord)Database.CurrentSpaceId.GetObject(OpenMode.ForWrite)).AppendEntity(pline);
        }

        /// <summary>The plane of the plan alignment (z 0).</summary>
        public Plane GetPlane() => new Plane(Point3d.Origin, Vector3d.ZAxis);

        /// <summary>The path as a polyline, not in the drawing.</summary>
        public override Curve BaseCurve => ToPolyline();

        /// <summary>The curve measures (GetPointAtDist, GetDistAtPoint, ...) run along the path.</summary>
        protected override Curve PathCurve => ToPolyline();

        /// <summary>The same path as a polyline (tangents and arcs), for crossings with other curves.</summary>
        internal Polyline ToPolyline()
        {
            var pline = new Polyline();
            foreach (double[] piece in Pieces())
                pline.AddVertexAt(pline.NumberOfVertices, new Point2d(piece[0], piece[1]), Math.Tan(piece[4] * piece[3] / 4), 0, 0);
            if (pline.NumberOfVertices > 0)
            {
                double[] last = Pieces().Last();
                Along(last, last[3], out double x, out double y, out double heading);
                pline.AddVertexAt(pline.NumberOfVertices, new Point2d(x, y), 0, 0, 0);
            }
            return pline;
        }

        /// <summary>The cross slope of one segment at a station, straight between the superelevation stations and held
        /// beyond the first and last; throws when the alignment has no superelevation for that segment.</summary>
        public double GetCrossSlopeAtStation(double station, SuperelevationCrossSegmentType segmentType, bool interpolate)
        {
            var known = superelevation.Where(s => s.Value.ContainsKey(segmentType)).OrderBy(s => s.Key)
                .Select(s => new KeyValuePair<double, double>(s.Key, s.Value[segmentType])).ToList();
            if (known.Count == 0) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "alignment " + Name + " has no superelevation for " + segmentType);
            if (station <= known[0].Key) return known[0].Value;
            for (int i = 1; i < known.Count; i++)
                if (station <= known[i].Key)
                {
                    if (!interpolate) return known[i - 1].Value;
                    double f = (station - known[i - 1].Key) / (known[i].Key - known[i - 1].Key);
                    return known[i - 1].Value + f * (known[i].Value - known[i - 1].Value);
                }
            return known[known.Count - 1].Value;
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("start", Start);
            filer.Write("direction", Direction);
            filer.Write("startStation", StartingStation);
            foreach (XElement e in elements) filer.Element.Add(new XElement(e));
            foreach (var s in superelevation)
                filer.Element.Add(new XElement("superelevation", new XAttribute("station", DrawingFiler.Format(s.Key)),
                    s.Value.Select(v => new XAttribute(v.Key.ToString(), DrawingFiler.Format(v.Value)))));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            Start = filer.ReadPoint3d("start");
            Direction = filer.ReadDouble("direction");
            StartingStation = filer.ReadDouble("startStation");
            elements.Clear();
            elements.AddRange(filer.Element.Elements().Where(e => e.Name == "tangent" || e.Name == "curve").Select(e => new XElement(e)));
            superelevation.Clear();
            foreach (XElement s in filer.Element.Elements("superelevation"))
                superelevation.Add(new KeyValuePair<double, Dictionary<SuperelevationCrossSegmentType, double>>(
                    double.Parse((string)s.Attribute("station"), CultureInfo.InvariantCulture),
                    s.Attributes().Where(a => a.Name != "station").ToDictionary(
                        a => (SuperelevationCrossSegmentType)Enum.Parse(typeof(SuperelevationCrossSegmentType), a.Name.LocalName),
                        a => double.Parse(a.Value, CultureInfo.InvariantCulture))));
        }
    }
}
