// Stand-in for Civil 3D's Autodesk.Civil.Runtime.CorridorState (see stubs/Civil3D): what a running subassembly sees at one
// station: its parameters and targets, where it sits (station, offset and elevation of its origin, baseline), the points,
// links and shapes it adds, the marked points, surfaces sampled across the section, and the errors it records. The corridor (Corridor.Rebuild) fills it; the
// same object is CivilApplication.ActiveDocument.CorridorState while a corridor is built.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.Runtime
{
    public class CorridorState
    {
        private readonly Dictionary<string, double[]> markedPoints = new Dictionary<string, double[]>();

        public ParamLongCollection ParamsLong { get; internal set; } = new ParamLongCollection();
        public ParamDoubleCollection ParamsDouble { get; internal set; } = new ParamDoubleCollection();
        public ParamStringCollection ParamsString { get; internal set; } = new ParamStringCollection();
        public ParamBoolCollection ParamsBool { get; internal set; } = new ParamBoolCollection();
        public ParamOffsetTargetCollection ParamsOffsetTarget { get; internal set; } = new ParamOffsetTargetCollection();
        public ParamElevationTargetCollection ParamsElevationTarget { get; internal set; } = new ParamElevationTargetCollection();
        public ParamSurfaceCollection ParamsSurface { get; internal set; } = new ParamSurfaceCollection();

        /// <summary>Kept for the whole corridor build, shared by all subassemblies.</summary>
        public ParamLongCollection ParamsLongGlobal { get; } = new ParamLongCollection();
        public ParamDoubleCollection ParamsDoubleGlobal { get; } = new ParamDoubleCollection();
        public ParamStringCollection ParamsStringGlobal { get; } = new ParamStringCollection();

        public PointCollection Points { get; internal set; } = new PointCollection();
        public LinkCollection Links { get; internal set; } = new LinkCollection();
        public ShapeCollection Shapes { get; internal set; } = new ShapeCollection();

        public CorridorMode Mode { get; set; } = CorridorMode.Layout;
        public CorridorLayoutModeDisplay LayoutModeDisplayType { get; set; }

        public double CurrentStation { get; internal set; }
        /// <summary>Offset and elevation of the running subassembly's origin, from the baseline and absolute.</summary>
        public double CurrentOffset { get; internal set; }
        public double CurrentElevation { get; internal set; }
        public ObjectId CurrentAlignmentId { get; internal set; }
        public ObjectId CurrentProfileId { get; internal set; }
        public ObjectId CurrentAssemblyId { get; internal set; }
        public ObjectId CurrentCorridorId { get; internal set; }
        public string CurrentSubassemblyName { get; internal set; } = "";
        public string CurrentCorridorName { get; internal set; } = "";
        public double CurrentRegionStartStation { get; internal set; }
        public double CurrentRegionEndStation { get; internal set; }

        /// <summary>What the subassemblies recorded at this station: level, code, message, source.</summary>
        public List<string> Errors { get; } = new List<string>();

        /// <summary>Set by an error of code StopProcessing: the corridor draws no more subassemblies at this station.</summary>
        public bool StopProcessing { get; internal set; }

        public void RecordError(CorridorError error, CorridorErrorLevel level, string message, string source, bool display)
        {
            Errors.Add(level + " " + error + ": " + message + " (" + source + ")");
            if (error == CorridorError.StopProcessing) StopProcessing = true;
        }

        /// <summary>The surface across the section between two points of the alignment (station, offset): a link between
        /// each two samples (triangle edges crossed, and the ends).</summary>
        public SampledSectionLinkCollection SampleSection(ObjectId surfaceId, ObjectId alignmentId, PointInMem from, PointInMem to)
        {
            var alignment = (Alignment)alignmentId.GetObject(OpenMode.ForRead);
            double x1 = 0, y1 = 0, x2 = 0, y2 = 0;
            alignment.PointLocation(from.Station, from.Offset, ref x1, ref y1);
            alignment.PointLocation(to.Station, to.Offset, ref x2, ref y2);
            List<KeyValuePair<double, double>> samples = ((TinSurface)surfaceId.GetObject(OpenMode.ForRead)).Sample(new Point2d(x1, y1), new Point2d(x2, y2));
            var links = new List<SampledSectionLink>();
            for (int i = 1; i < samples.Count; i++)
                links.Add(new SampledSectionLink(from.Offset + (to.Offset - from.Offset) * samples[i - 1].Key, samples[i - 1].Value,
                                                 from.Offset + (to.Offset - from.Offset) * samples[i].Key, samples[i].Value));
            return new SampledSectionLinkCollection(links);
        }

        /// <summary>The same between two points the subassembly added (their offsets from its origin), at this station.</summary>
        public SampledSectionLinkCollection SampleSection(ObjectId surfaceId, ObjectId alignmentId, IPoint from, IPoint to) =>
            SampleSection(surfaceId, alignmentId, new PointInMem { Station = CurrentStation, Offset = CurrentOffset + from.Offset },
                          new PointInMem { Station = CurrentStation, Offset = CurrentOffset + to.Offset });

        /// <summary>Where a line from the start point (station, offset, elevation) at the slope (rise over run, outward) meets
        /// the surface, looking right (greater offsets) or left, within 1000; throws when it doesn't.</summary>
        public IPoint IntersectSurface(ObjectId surfaceId, ObjectId alignmentId, PointInMem start, bool lookRight, double slope)
        {
            const double reach = 1000;
            var end = new PointInMem { Station = start.Station, Offset = start.Offset + (lookRight ? reach : -reach) };
            double previous = double.NaN, previousOffset = 0;
            foreach (SampledSectionLink link in SampleSection(surfaceId, alignmentId, start, end))
                foreach (double[] p in new[] { new[] { link.StartPointOffset, link.StartPointElevation }, new[] { link.EndPointOffset, link.EndPointElevation } })
                {
                    double gap = start.Elevation + slope * Math.Abs(p[0] - start.Offset) - p[1];
                    if (!double.IsNaN(previous) && Math.Sign(gap) != Math.Sign(previous))
                    {
                        double f = previous / (previous - gap), offset = previousOffset + f * (p[0] - previousOffset);
                        return new Point(-1, offset, start.Elevation + slope * Math.Abs(offset - start.Offset));
                    }
                    if (gap == 0) return new Point(-1, p[0], p[1]);
                    previous = gap;
                    previousOffset = p[0];
                }
            throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "the slope does not meet the surface");
        }

        /// <summary>A marked point by name: plan X, Y and elevation.</summary>
        public void SetMarkedPoint(string name, double x, double y, double elevation) => markedPoints[name] = new[] { x, y, elevation };

        public bool GetMarkedPoint(string name, ref double x, ref double y, ref double elevation)
        {
            if (!markedPoints.TryGetValue(name, out double[] p)) return false;
            x = p[0];
            y = p[1];
            elevation = p[2];
            return true;
        }

        /// <summary>Fresh parameters and geometry for the next subassembly.</summary>
        internal void Reset(string subassemblyName)
        {
            ParamsLong = new ParamLongCollection();
            ParamsDouble = new ParamDoubleCollection();
            ParamsString = new ParamStringCollection();
            ParamsBool = new ParamBoolCollection();
            ParamsOffsetTarget = new ParamOffsetTargetCollection();
            ParamsElevationTarget = new ParamElevationTargetCollection();
            ParamsSurface = new ParamSurfaceCollection();
            Points = new PointCollection();
            Links = new LinkCollection();
            Shapes = new ShapeCollection();
            CurrentSubassemblyName = subassemblyName;
        }
    }
}
