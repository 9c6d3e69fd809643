// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Corridor (see stubs/Civil3D): a corridor names its baseline
// alignment and profile, its stations, its assembly (each subassembly as DLL, class and parameter values, its targets, and
// the point of an earlier subassembly it hangs from) and marked points; Rebuild runs each subassembly at each station through
// its public entry points (GetLogicalNames, GetInputParameters, GetOutputParameters, Draw) as Civil 3D does, and keeps the
// points, links and shapes made (offsets from the baseline, absolute elevations), the output parameters and the errors.
//   <Corridor name="Road" baseline="1A" profile="1B" start="0" end="100" frequency="50" mode="Design" assembly="3C">
//     <subassembly name="Lane" dll="043_ZaldaVan/src/bin/Debug/ZaldaVan.dll" class="ZaldaVan.PELTELINLane" parent="" point="0">
//       <param name="Side" value="0" />  <target name="TargetWidth" object="2A" />
//     </subassembly>
//     <markedPoint name="Edge" offset="8" rise="0.4" />   (offset from the baseline; rise above the profile)
//     <station at="112.5" description="..." />   (a station added to the region, also built)
//   </Corridor>
// Its one baseline (the alignment and profile) has one region, from start to end, of the frequency's stations and the
// added ones; rebuildAutomatic="true" marks a corridor that rebuilds when changed.
// DLL paths are relative to the folder holding All.slnx (or absolute).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Runtime;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Corridor : Entity
    {
        private XElement definition = new XElement("definition");
        private List<XElement> sections = new List<XElement>();

        private List<Baseline> baselines;

        /// <summary>The corridor's baseline (one, with one region).</summary>
        public List<Baseline> Baselines => baselines ?? (baselines = new List<Baseline> { new Baseline(this) });

        public bool RebuildAutomatic
        {
            get => Text("rebuildAutomatic") == "true";
            set => definition.SetAttributeValue("rebuildAutomatic", value ? "true" : "false");
        }

        internal ObjectId AlignmentId => Refs.Find(Database, Text("baseline"));
        internal ObjectId ProfileId => Refs.Find(Database, Text("profile"));

        internal double StartStation => Number("start", ((Alignment)AlignmentId.GetObject(OpenMode.ForRead)).StartingStation);
        internal double EndStation => Number("end", ((Alignment)AlignmentId.GetObject(OpenMode.ForRead)).EndingStation);

        /// <summary>The stations built: the frequency's from the start (up to the end), and the added ones, in order.</summary>
        internal double[] SortedStations()
        {
            double start = StartStation, end = EndStation, frequency = Number("frequency", end - start);
            var stations = new List<double>();
            for (int i = 0; start + i * frequency <= end + 1e-9 && (i == 0 || frequency > 0); i++) stations.Add(Math.Min(start + i * frequency, end));
            return stations.Concat(AdditionalStations()).Distinct().OrderBy(s => s).ToArray();
        }

        internal double[] AdditionalStations() =>
            definition.Elements("station").Select(e => double.Parse((string)e.Attribute("at"), CultureInfo.InvariantCulture)).ToArray();

        internal void AddStation(double station, string description)
        {
            if (AdditionalStations().Any(s => Math.Abs(s - station) < 1e-6)) return;
            definition.Add(new XElement("station", new XAttribute("at", F(station)), new XAttribute("description", description ?? "")));
        }

        internal void DeleteStation(double station) =>
            definition.Elements("station").Where(e => Math.Abs(double.Parse((string)e.Attribute("at"), CultureInfo.InvariantCulture) - station) < 1e-6).Remove();

        private string Text(string name, string fallback = "") => (string)definition.Attribute(name) ?? fallback;
        private double Number(string name, double fallback) =>
            definition.Attribute(name) == null ? fallback : double.Parse(Text(name), CultureInfo.InvariantCulture);

        private static string F(double v) => DrawingFiler.Format(Math.Round(v, 6));

        /// <summary>Builds every station again; run inside a transaction of the corridor's drawing.</summary>
        public void Rebuild()
        {
            ObjectId baselineId = Refs.Find(Database, Text("baseline")), profileId = Refs.Find(Database, Text("profile"));
            var baseline = (Alignment)baselineId.GetObject(OpenMode.ForRead);
            var profile = profileId.IsNull ? null : (Profile)profileId.GetObject(OpenMode.ForRead);
            double start = Number("start", baseline.StartingStation), end = Number("end", baseline.EndingStation);
            var subassemblies = definition.Elements("subassembly").Select(e => new { e, sa = Create(e) }).ToList();
            CivilDocument document = CivilApplication.GetCivilDocument(Database);
            var state = new CorridorState
            {
                Mode = (CorridorMode)Enum.Parse(typeof(CorridorMode), Text("mode", "Design")),
                CurrentAlignmentId = baselineId,
                CurrentProfileId = profileId,
                CurrentCorridorId = ObjectId,
                CurrentCorridorName = Name,
                CurrentAssemblyId = Refs.Find(Database, Text("assembly")),
                CurrentRegionStartStation = start,
                CurrentRegionEndStation = end
            };
            document.CorridorState = state;
            sections = new List<XElement>();
            foreach (double station in SortedStations())
            {
                var section = new XElement("section", new XAttribute("station", F(station)));
                sections.Add(section);
                state.CurrentStation = station;
                state.Errors.Clear();
                state.StopProcessing = false;
                double baseElevation = profile == null ? 0 : profile.ElevationAt(station);
                foreach (XElement mark in definition.Elements("markedPoint"))
                {
                    double x = 0, y = 0;
                    baseline.PointLocation(station, Attr(mark, "offset"), ref x, ref y);
                    state.SetMarkedPoint((string)mark.Attribute("name"), x, y, baseElevation + Attr(mark, "rise"));
                }
                var drawn = new Dictionary<string, List<double[]>>();
                foreach (var item in subassemblies)
                {
                    if (state.StopProcessing) break;
                    string name = (string)item.e.Attribute("name");
                    double offset = 0, elevation = baseElevation;
                    string parent = (string)item.e.Attribute("parent");
                    if (!string.IsNullOrEmpty(parent) && drawn.TryGetValue(parent, out List<double[]> parentPoints))
                    {
                        int point = (int)Attr(item.e, "point");
                        if (point < parentPoints.Count)
                        {
                            offset = parentPoints[point][0];
                            elevation = parentPoints[point][1];
                        }
                    }
                    state.Reset(name);
                    state.CurrentOffset = offset;
                    state.CurrentElevation = elevation;
                    var result = new XElement("subassembly", new XAttribute("name", name), new XAttribute("offset", F(offset)), new XAttribute("elevation", F(elevation)));
                    section.Add(result);
                    try
                    {
                        Call(item.sa, "GetLogicalNames", state);
                        var logicalNames = new HashSet<string>(state.ParamsLong.Select(p => p.Name));
                        Call(item.sa, "GetInputParameters", state);
                        Call(item.sa, "GetOutputParameters", state);
                        SetInputs(item.e, state, logicalNames);
                        Call(item.sa, "Draw", state);
                    }
                    catch (Exception e)
                    {
                        Exception inner = e is TargetInvocationException t && t.InnerException != null ? t.InnerException : e;
                        state.Errors.Add("Error " + inner.GetType().Name + ": " + inner.Message + " (" + name + ")");
                    }
                    drawn[name] = state.Points.Select(p => new[] { offset + p.Offset, elevation + p.Elevation }).ToList();
                    Record(result, state, offset, elevation);
                }
                foreach (string error in state.Errors) section.Add(new XElement("error", error));
            }
        }

        /// <summary>The baseline's feature lines: per code, the k-th point of that code at each station built, joined in
        /// station order (plan point from the baseline, elevation as built).</summary>
        internal Autodesk.Civil.Roadway.DatabaseServices.BaselineFeatureLines FeatureLines()
        {
            {
                var baseline = (Alignment)Refs.Find(Database, Text("baseline")).GetObject(OpenMode.ForRead);
                var lines = new Dictionary<string, Dictionary<int, List<Autodesk.Civil.Roadway.DatabaseServices.FeatureLinePoint>>>();
                foreach (XElement section in sections)
                {
                    double station = Attr(section, "station");
                    var seen = new Dictionary<string, int>();
                    foreach (XElement point in section.Elements("subassembly").Elements("point"))
                        foreach (string code in ((string)point.Attribute("codes") ?? "").Split(',').Where(c => c.Length > 0))
                        {
                            seen.TryGetValue(code, out int k);
                            seen[code] = k + 1;
                            double x = 0, y = 0;
                            baseline.PointLocation(station, Attr(point, "offset"), ref x, ref y);
                            if (!lines.ContainsKey(code)) lines[code] = new Dictionary<int, List<Autodesk.Civil.Roadway.DatabaseServices.FeatureLinePoint>>();
                            if (!lines[code].ContainsKey(k)) lines[code][k] = new List<Autodesk.Civil.Roadway.DatabaseServices.FeatureLinePoint>();
                            lines[code][k].Add(new Autodesk.Civil.Roadway.DatabaseServices.FeatureLinePoint(new Autodesk.AutoCAD.Geometry.Point3d(x, y, Attr(point, "elevation"))));
                        }
                }
                var map = lines.Select(code =>
                {
                    var collection = new Autodesk.Civil.Roadway.DatabaseServices.FeatureLineCollection();
                    foreach (var line in code.Value.Values) collection.Add(new Autodesk.Civil.Roadway.DatabaseServices.FeatureLine(code.Key, line));
                    return collection;
                }).ToList();
                return new Autodesk.Civil.Roadway.DatabaseServices.BaselineFeatureLines(map);
            }
        }

        private static double Attr(XElement e, string name) =>
            e.Attribute(name) == null ? 0 : double.Parse((string)e.Attribute(name), CultureInfo.InvariantCulture);

        /// <summary>An instance of the element's class (attribute class) from its DLL (attribute dll; also the networks' rules).</summary>
        internal static object Create(XElement e)
        {
            string dll = (string)e.Attribute("dll");
            System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadFrom(Path.IsPathRooted(dll) ? dll : Path.Combine(RepositoryRoot(), dll));
            Type type = assembly.GetType((string)e.Attribute("class"), true);
            return Activator.CreateInstance(type, true);
        }

        private static string RepositoryRoot()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (dir != null && !File.Exists(Path.Combine(dir.FullName, "All.slnx"))) dir = dir.Parent;
            return dir?.FullName ?? Directory.GetCurrentDirectory();
        }

        private static void Call(object subassembly, string entryPoint, CorridorState state) =>
            subassembly.GetType().GetMethod(entryPoint, new[] { typeof(CorridorState) }).Invoke(subassembly, new object[] { state });

        /// <summary>The drawing's parameter values, each into the collection its name was registered in; logical names get
        /// their targets (offset, elevation or surface as the registered kind says). A logical name that is also a parameter
        /// of another kind (042's "Offset" and "Slope") leaves the value to that parameter, as Civil 3D keeps the two apart.</summary>
        private void SetInputs(XElement subassembly, CorridorState state, HashSet<string> logicalNames)
        {
            foreach (XElement param in subassembly.Elements("param"))
            {
                string name = (string)param.Attribute("name"), value = (string)param.Attribute("value");
                if (state.ParamsLong.Contains(name) && !logicalNames.Contains(name)) state.ParamsLong.Add(name, int.Parse(value, CultureInfo.InvariantCulture));
                else if (state.ParamsDouble.Contains(name)) state.ParamsDouble.Add(name, double.Parse(value, CultureInfo.InvariantCulture));
                else if (state.ParamsString.Contains(name)) state.ParamsString.Add(name, value);
                else if (state.ParamsBool.Contains(name)) state.ParamsBool.Add(name, bool.Parse(value));
                else if (state.ParamsLong.Contains(name)) state.ParamsLong.Add(name, int.Parse(value, CultureInfo.InvariantCulture));
                else state.Errors.Add("Warning ParameterNotFound: " + name + " (" + state.CurrentSubassemblyName + ")");
            }
            foreach (XElement target in subassembly.Elements("target"))
            {
                string name = (string)target.Attribute("name");
                ObjectId id = Refs.Find(Database, (string)target.Attribute("object"));
                switch (state.ParamsLong.Contains(name) ? (ParamLogicalNameType)state.ParamsLong.Value(name) : ParamLogicalNameType.None)
                {
                    case ParamLogicalNameType.OffsetTarget: state.ParamsOffsetTarget.Add(name, new WidthOffsetTarget(id)); break;
                    case ParamLogicalNameType.ElevationTarget: state.ParamsElevationTarget.Add(name, new SlopeElevationTarget(id)); break;
                    case ParamLogicalNameType.Surface: state.ParamsSurface.Add(name, id); break;
                    default: state.Errors.Add("Warning LogicalNameNotFound: " + name + " (" + state.CurrentSubassemblyName + ")"); break;
                }
            }
        }

        private static void Record(XElement result, CorridorState state, double offset, double elevation)
        {
            foreach (Point p in state.Points)
                result.Add(new XElement("point", new XAttribute("n", p.Index), new XAttribute("offset", F(offset + p.Offset)),
                    new XAttribute("elevation", F(elevation + p.Elevation)), new XAttribute("codes", p.Codes.ToString())));
            foreach (Link l in state.Links)
                result.Add(new XElement("link", new XAttribute("n", l.Index), new XAttribute("points", string.Join(" ", l.Points.Select(Number))),
                    new XAttribute("codes", l.Codes.ToString())));
            foreach (Shape s in state.Shapes)
                result.Add(new XElement("shape", new XAttribute("n", s.Index), new XAttribute("links", string.Join(" ", s.Links.Select(l => l.Index))),
                    new XAttribute("codes", s.Codes.ToString())));
            foreach (IParam p in Outputs(state))
                result.Add(new XElement("output", new XAttribute("name", p.Name), new XAttribute("value", Convert.ToString(((dynamic)p).Value, CultureInfo.InvariantCulture))));
        }

        private static string Number(IPoint p) => p is Point point ? point.Index.ToString(CultureInfo.InvariantCulture) : "?";

        private static IEnumerable<IParam> Outputs(CorridorState state) =>
            state.ParamsLong.Cast<IParam>().Concat(state.ParamsDouble).Concat(state.ParamsString).Concat(state.ParamsBool)
                .Where(p => p.Access == ParamAccessType.Output || p.Access == ParamAccessType.InputAndOutput || p.Access == ParamAccessType.DisplayOnly ||
                            p.Access == ParamAccessType.ReadOnly);

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            foreach (XAttribute a in definition.Attributes()) filer.Element.SetAttributeValue(a.Name, a.Value);
            foreach (XElement e in definition.Elements()) filer.Element.Add(new XElement(e));
            foreach (XElement s in sections) filer.Element.Add(new XElement(s));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            definition = new XElement("definition",
                filer.Element.Attributes().Where(a => new[] { "baseline", "profile", "start", "end", "frequency", "mode", "assembly", "rebuildAutomatic" }.Contains(a.Name.LocalName)).Select(a => new XAttribute(a)),
                filer.Element.Elements().Where(e => e.Name == "subassembly" || e.Name == "markedPoint" || e.Name == "station").Select(e => new XElement(e)));
            sections = filer.Element.Elements("section").Select(e => new XElement(e)).ToList();
        }
    }
}
