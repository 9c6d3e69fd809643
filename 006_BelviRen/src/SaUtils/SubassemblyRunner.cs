using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Vector = System.Windows.Vector;
using Condition = BelviRen.GsaGeometry.Condition;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using SybeTraAppUtils.Conversion;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.SaUtils
{
    /// <summary>
    /// Runs a subassembly: walks its GsaGeometryList in id order, calling each component's GetGeometry
    /// with the run's own callbacks (the points, links and shapes made so far, parameter and variable
    /// values, the side and mode, condition tests, aborts) joined to the host's callbacks (surfaces,
    /// XRecords, marked points, station and corridor data), and keeps what the components make in
    /// the subassembly's points, links and shapes collections.
    /// </summary>
    public class SubassemblyRunner
    {
        private readonly Subassembly MySubassembly;
        private readonly SubassemblyRuntimeUtilities MyHost;
        private SaMode MyMode;
        private double MySide;
        private bool MyStopped;
        private readonly HashSet<int> MyNullifiedGeomIds = new HashSet<int>();

        /// <summary>
        /// Host callbacks are taken from Host (any of them may be null); the callbacks a run answers
        /// itself replace the host's.
        /// </summary>
        public SubassemblyRunner(Subassembly subassembly, SubassemblyRuntimeUtilities Host)
        {
            MySubassembly = subassembly;
            MyHost = Host;
        }

        /// <summary>The message of the Abort component that ended the last run, else null.</summary>
        public string AbortMessage { get; private set; }

        public SubassemblyRuntimeUtilities RuntimeUtilities { get; private set; }

        /// <summary>
        /// Runs every component once; returns false when an Abort or StopProcessingConditional ended
        /// the run early.
        /// </summary>
        public bool Run(SaMode Mode, double Side)
        {
            MyMode = Mode;
            MySide = Side;
            MyStopped = false;
            AbortMessage = null;
            MyNullifiedGeomIds.Clear();

            Subassembly sa = MySubassembly;
            RuntimeUtilities = MakeRuntimeUtilities();
            sa.SetSubassemblyRuntimeUtilities(RuntimeUtilities);
            GsaGeometryHelper.GetSideMethod = () => MySide;
            sa.GetPointsCollection().Clear();
            sa.GetLinksCollection().Clear();
            sa.GetShapesCollection().Clear();
            sa.ClearNullifiedPathPoints();
            sa.SetInputParamRuntimeValuesToDefault();
            sa.BuildExcludedPaths();

            foreach (GsaGeometryBase geom in sa.GeometryList.GetItemsSource().OrderBy(g => g.GeometryId).ToList())
            {
                if (!geom.IsGetGeometryImplemented())
                {
                    continue;
                }

                sa.SetCurrentExecutingGeomId(geom.GeometryId);
                geom.GetGeometry(Mode, RuntimeUtilities, out IEnumerable<ISaPointBase> points,
                    out IEnumerable<ISaLinkBase> links, out IEnumerable<ISaShapeBase> shapes);

                if (points != null) sa.GetPointsCollection().AddRange(points.Where(p => p != null));
                if (links != null) sa.GetLinksCollection().AddRange(links.Where(l => l != null));
                if (shapes != null) sa.GetShapesCollection().AddRange(shapes.Where(s => s != null));

                ApplyNullifiedPaths();

                if (MyStopped)
                {
                    break;
                }
            }

            sa.ResetCurrentExecutingGeomId();
            return !MyStopped;
        }

        /// <summary>
        /// A path nullified by NullifyPath loses what the components on it made: the components that
        /// depend on the nullified point (its dependent path) make nothing that exists.
        /// </summary>
        private void ApplyNullifiedPaths()
        {
            Subassembly sa = MySubassembly;
            foreach (string id in sa.GetNullifiedPathPoints())
            {
                int pointId;
                if (int.TryParse(id, out pointId))
                {
                    MyNullifiedGeomIds.UnionWith(sa.GetDependentPathGeometryIds(pointId));
                }
            }

            foreach (ISaGeometryBase made in sa.GetPointsCollection().Cast<ISaGeometryBase>()
                .Concat(sa.GetLinksCollection()).Concat(sa.GetShapesCollection())
                .Where(g => MyNullifiedGeomIds.Contains(g.GeometryId)))
            {
                made.Exists = false;
            }
        }

        private ISaPointBase GetPoint(string Id)
        {
            return MySubassembly.GetPointsCollection().LastOrDefault(p => p.Id.ToString() == Id);
        }

        private ISaPointBase GetRefPoint(string RefPointId, out bool ActualRefPointExists)
        {
            ISaPointBase p = GetPoint(RefPointId);
            ActualRefPointExists = p != null && p.Exists && !MySubassembly.IsNullifiedPathPoint(RefPointId);
            return p;
        }

        private ISaLinkBase GetLink(string Id)
        {
            return MySubassembly.GetLinksCollection().LastOrDefault(l => l.Id.ToString() == Id);
        }

        private string GetParamValue(string ParamValueString, Subassembly ActiveSubassembly, GetPointDelegate GetPointMethod,
            int CurrentPointId, double side)
        {
            return GetParamValueGseLayout(ParamValueString, ActiveSubassembly, GetPointMethod ?? GetPoint, MyMode, side);
        }

        private object GetParamValue2(string ParamValueString, Subassembly ActiveSubassembly, ISaPointBase CurrentPoint, double side)
        {
            string val = GetParamValueGseLayout(ParamValueString ?? string.Empty, ActiveSubassembly, GetPoint, MyMode, side);
            double num;
            return ConversionUtils.TryParseDouble(val, out num) ? num : val;
        }

        /// <summary>Postback to an external (input/output) parameter of the subassembly.</summary>
        private void SetParamValue(string ParamName, object NewValue, Subassembly ActiveSubassembly)
        {
            ParameterBase p = ActiveSubassembly.ExternalParameters.GetParameter(ParamName);
            if (p != null)
            {
                p.RuntimeValue = NewValue;
            }
        }

        /// <summary>Postback to a variable (internal parameter) of the subassembly.</summary>
        private void SetVariableValue(string VariableName, object NewValue, Subassembly ActiveSubassembly)
        {
            ParameterBase p = ActiveSubassembly.InternalParameters.GetParameter(VariableName);
            if (p != null)
            {
                p.RuntimeValue = NewValue;
            }
        }

        /// <summary>
        /// Returns the index of the first test case whose conditions hold, else -1. The conditions of
        /// a case are joined in order, each by its own operator to the result of those before it.
        /// </summary>
        private int EvalConditional(IEnumerable<ComplexCondition> Conditions, GetRefPointDelegate GetRefPointMethod, int RefPntId)
        {
            int idx = 0;
            foreach (ComplexCondition testCase in Conditions ?? new ComplexCondition[0])
            {
                bool? result = null;
                foreach (Condition c in testCase.GetConditionsSource())
                {
                    bool b = EvalCondition(c, RefPntId);
                    if (result == null)
                    {
                        result = b;
                        continue;
                    }
                    switch (c.Operator)
                    {
                        case Condition.OperatorEnum.And: result = result.Value && b; break;
                        case Condition.OperatorEnum.Nand: result = !(result.Value && b); break;
                        case Condition.OperatorEnum.Or: result = result.Value || b; break;
                        case Condition.OperatorEnum.Nor: result = !(result.Value || b); break;
                        case Condition.OperatorEnum.Xor: result = result.Value ^ b; break;
                    }
                }
                if (result == true)
                {
                    return idx;
                }
                idx++;
            }
            return -1;
        }

        private bool EvalCondition(Condition c, int RefPntId)
        {
            string s0 = GetParamValue(c.Value0 ?? string.Empty, MySubassembly, GetPoint, RefPntId, MySide);
            string s1 = GetParamValue(c.Value1 ?? string.Empty, MySubassembly, GetPoint, RefPntId, MySide);
            double v0, v1, tol, ofs;
            bool numeric = ConversionUtils.TryParseDouble(s0, out v0) & ConversionUtils.TryParseDouble(s1, out v1);
            if (!ConversionUtils.TryParseDouble(GetParamValue(c.Tolerance ?? "0", MySubassembly, GetPoint, RefPntId, MySide), out tol) || double.IsNaN(tol))
            {
                tol = 0.0;
            }

            switch (c.Comparator)
            {
                case ConditionalComparatorEnum.EqualTo:
                    return numeric ? v0 == v1 : string.Equals(s0, s1, StringComparison.OrdinalIgnoreCase);
                case ConditionalComparatorEnum.NotEqualTo:
                    return numeric ? v0 != v1 : !string.Equals(s0, s1, StringComparison.OrdinalIgnoreCase);
                case ConditionalComparatorEnum.GreaterThan: return numeric && v0 > v1;
                case ConditionalComparatorEnum.LessThan: return numeric && v0 < v1;
                case ConditionalComparatorEnum.GreaterThanEqualTo: return numeric && v0 >= v1;
                case ConditionalComparatorEnum.LessThanEqualTo: return numeric && v0 <= v1;
                case ConditionalComparatorEnum.FuzzyEqualTo: return numeric && FuzzyEquals(v0, v1, tol);
                case ConditionalComparatorEnum.IsMultipleOf:
                    if (!numeric || v1 == 0.0) return false;
                    if (!ConversionUtils.TryParseDouble(c.IsMultipleOffset, out ofs) || double.IsNaN(ofs)) ofs = 0.0;
                    double q = (v0 - ofs) / v1;
                    return FuzzyEquals(q, Math.Round(q), tol);
                case ConditionalComparatorEnum.In:
                case ConditionalComparatorEnum.NotIn:
                    bool isIn = s1.Split(',').Select(item => item.Trim()).Any(item => string.Equals(item, s0.Trim(), StringComparison.OrdinalIgnoreCase)
                        || (ConversionUtils.TryParseDouble(item, out v1) && ConversionUtils.TryParseDouble(s0, out v0) && v0 == v1));
                    return c.Comparator == ConditionalComparatorEnum.In ? isIn : !isIn;
                case ConditionalComparatorEnum.Like:
                    return LikeOperator.LikeString(s0, s1, CompareMethod.Text);
                case ConditionalComparatorEnum.IsNull:
                    return string.IsNullOrEmpty(s0) || (ConversionUtils.TryParseDouble(s0, out v0) && double.IsNaN(v0));
            }
            return false;
        }

        private void Stop(string message)
        {
            MyStopped = true;
            AbortMessage = message;
        }

        private SubassemblyRuntimeUtilities MakeRuntimeUtilities()
        {
            SubassemblyRuntimeUtilities h = MyHost;
            return new SubassemblyRuntimeUtilities(
                GetPoint: GetPoint,
                GetRefPoint: GetRefPoint,
                GetLink: GetLink,
                GetParamRuntimeValue: GetParamValue,
                SetParamValue: SetParamValue,
                SetVariableValue: SetVariableValue,
                EvalConditional: EvalConditional,
                GetSide: () => MySide,
                PostWarning: h?.PostWarning(),
                PostError: h?.PostError(),
                AbortSubassembly: msg => { Stop(msg); h?.AbortSubassembly()?.Invoke(msg); },
                PostMessageToCommandHistory: h?.PostMessageToCommandHistory(),
                GetSurfacePoints: h?.GetSurfacePoints(),
                IntersectSurface: h?.IntersectSurface(),
                GetElevationOnSurface: h?.GetElevationOnSurface(),
                GetPipeRadius: h?.GetPipeProperties(),
                ResolveSuper: h?.ResolveSuper(),
                PostStopConditionalError: msg => { Stop(msg); h?.PostStopConditionalError()?.Invoke(msg); },
                GetOriginRelativeToBaseline: h?.GetOriginRelativeToBaseline() ?? (() => new Vector(0, 0)),
                GetCurrentStation: h?.GetCurrentStation() ?? (() => 0.0),
                GetCurrentBaselineRadius: h?.GetCurrentBaselineRadius(),
                InvokeSubassembly: h?.InvokeSubassembly(),
                GetMarkedPoint: h?.GetMarkedPoint(),
                SetMarkedPoint: h?.SetMarkedPoint(),
                GetXRecord: h?.GetXRecord(),
                SetXRecord: h?.SetXRecord(),
                GetParamValue2: GetParamValue2,
                GetCurrentMode: () => MyMode,
                GetHostIsSaS: () => false,
                GetAllLinks: () => MySubassembly.GetLinksCollection(),
                RemoveXRecord: h?.RemoveXRecord(),
                GetLinksCollection: () => MySubassembly.GetLinksCollection(),
                CheckLicense: h?.CheckLicense(),
                SimpleEncrypt: h?.SimpleEncrypt(),
                SimpleDecrypt: h?.SimpleDecrypt(),
                SetIntellassemblySpecialInstruction: h?.SetIntellassemblySpecialInstruction(),
                GetCurrentProfileGrade: h?.GetCurrentProfileGrade(),
                GetCurrentAligmentAzimuth: h?.GetCurrentAligmentAzimuth(),
                GetCurrentAligmentDeltaAzimuth: h?.GetCurrentAligmentDeltaAzimuth(),
                CountIntellassemblyTargets: h?.CountIntellassemblyTargets(),
                GetSuperelevationCriticalStationData: h?.GetSuperelevationCriticalStationData(),
                InsertBlock: h?.InsertBlock(),
                ParseBool: GsaGeometryHelper.ParseBool,
                GetWorldCoordinates: h?.GetWorldCoordinates(),
                GetSubassemblyName: () => MySubassembly.Name,
                ResolveSuperOnTarge: h?.ResolveSuperOnTarget(),
                GetBaselineProperties: h?.GetBaselineProperties(),
                GetRailCantData: h?.GetRailCantData(),
                GetCorridorProperties: h?.GetCorridorProperties(),
                GetAllShapes: () => MySubassembly.GetShapesCollection(),
                IsFirstStationOnRegion: h?.IsFirstStationOnRegion(),
                IsLastStationOnRegion: h?.IsLastStationOnRegion(),
                IsOnFirstRegion: h?.IsOnFirstRegion(),
                IsOnLastRegion: h?.IsOnLastRegion(),
                GetAllPoints: () => MySubassembly.GetPointsCollection());
        }
    }
}
