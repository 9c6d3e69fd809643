// Stand-in for Civil 3D's Autodesk.Civil.Runtime.CorridorState (see stubs/Civil3D): what a running subassembly sees at one
// station: its parameters and targets, where it sits (station, offset and elevation of its origin, baseline), the points,
// links and shapes it adds, the marked points, and the errors it records. The corridor (Corridor.Rebuild) fills it; the
// same object is CivilApplication.ActiveDocument.CorridorState while a corridor is built.
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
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
