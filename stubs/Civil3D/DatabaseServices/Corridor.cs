// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Corridor (see stubs/Civil3D): a corridor names its baseline
// alignment and profile, its stations, its assembly (each subassembly as DLL, class and parameter values, its targets, and
// the point of an earlier subassembly it hangs from) and marked points; Rebuild runs each subassembly at each station through
// its public entry points (GetLogicalNames, GetInputParameters, GetOutputParameters, Draw) as Civil 3D does, and keeps the
// points, links and shapes made (offsets from the baseline, absolute elevations), the output parameters and the errors.
//   <Corridor name="Road" baseline="1A" profile="1B" start="0" end="100" frequency="50" mode="Design">
//     <subassembly name="Lane" dll="043_ZaldaVan/src/bin/Debug/ZaldaVan.dll" class="ZaldaVan.PELTELINLane" parent="" point="0">
//       <param name="Side" value="0" />  <target name="TargetWidth" object="2A" />
//     </subassembly>
//     <markedPoint name="Edge" offset="8" rise="0.4" />   (offset from the baseline; rise above the profile)
//   </Corridor>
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

        public string Name { get; set; } = "";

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
            double frequency = Number("frequency", end - start);
            var subassemblies = definition.Elements("subassembly").Select(e => new { e, sa = Create(e) }).ToList();
            CivilDocument document = CivilApplication.GetCivilDocument(Database);
            var state = new CorridorState
            {
                Mode = (CorridorMode)Enum.Parse(typeof(CorridorMode), Text("mode", "Design")),
                CurrentAlignmentId = baselineId,
                CurrentProfileId = profileId,
                CurrentCorridorId = ObjectId,
                CurrentCorridorName = Name,
                CurrentRegionStartStation = start,
                CurrentRegionEndStation = end
            };
            document.CorridorState = state;
            sections = new List<XElement>();
            for (int i = 0; start + i * frequency <= end + 1e-9 && (i == 0 || frequency > 0); i++)
            {
                double station = Math.Min(start + i * frequency, end);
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
                        Call(item.sa, "GetInputParameters", state);
                        Call(item.sa, "GetOutputParameters", state);
                        SetInputs(item.e, state);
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

        private static double Attr(XElement e, string name) =>
            e.Attribute(name) == null ? 0 : double.Parse((string)e.Attribute(name), CultureInfo.InvariantCulture);

        private static object Create(XElement e)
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
        /// their targets (offset, elevation or surface as the registered kind says).</summary>
        private void SetInputs(XElement subassembly, CorridorState state)
        {
            foreach (XElement param in subassembly.Elements("param"))
            {
                string name = (string)param.Attribute("name"), value = (string)param.Attribute("value");
                if (state.ParamsLong.Contains(name)) state.ParamsLong.Add(name, int.Parse(value, CultureInfo.InvariantCulture));
                else if (state.ParamsDouble.Contains(name)) state.ParamsDouble.Add(name, double.Parse(value, CultureInfo.InvariantCulture));
                else if (state.ParamsString.Contains(name)) state.ParamsString.Add(name, value);
                else if (state.ParamsBool.Contains(name)) state.ParamsBool.Add(name, bool.Parse(value));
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
                filer.Element.Attributes().Where(a => new[] { "baseline", "profile", "start", "end", "frequency", "mode" }.Contains(a.Name.LocalName)).Select(a => new XAttribute(a)),
                filer.Element.Elements().Where(e => e.Name == "subassembly" || e.Name == "markedPoint").Select(e => new XElement(e)));
            sections = filer.Element.Elements("section").Select(e => new XElement(e)).ToList();
        }
    }
}
