// Stand-in for Civil 3D's Autodesk.Civil.Runtime.PipeNetworkState (see stubs/Civil3D): what a running pipe-network rule sees:
// its parameters, the part it runs on (a structure or a pipe), the layout mode, the downstream elevation the previous pipe
// of the run left, and where it records values and error messages on that part. Network.ApplyRules fills it; the same
// object is CivilApplication.ActiveDocument.NetworkState while rules run.
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.Runtime
{
    public class PipeNetworkState
    {
        private Dictionary<string, string> resources = new Dictionary<string, string>();

        public ParamDoubleCollection ParamsDouble { get; private set; } = new ParamDoubleCollection();
        public ParamLongCollection ParamsLong { get; private set; } = new ParamLongCollection();
        public ParamBoolCollection ParamsBool { get; private set; } = new ParamBoolCollection();
        public ParamStringCollection ParamsString { get; private set; } = new ParamStringCollection();

        public ObjectId CurrentStructureId { get; set; }
        public ObjectId CurrentPipeId { get; set; }
        public bool IsInLayoutMode { get; set; }

        /// <summary>No elevation recorded yet: 1.79E+308.</summary>
        public double LastPipeElevation { get; set; } = 1.79E+308;

        /// <summary>The parameter name the rule's resource id stands for ("" when the rule has none).</summary>
        public string RuleResourceString(string resourceId) => resources.TryGetValue(resourceId, out string name) ? name : "";

        /// <summary>Fresh parameters for the next rule (the run's last pipe elevation and the current part stay).</summary>
        internal void Reset(Dictionary<string, string> ruleResources)
        {
            resources = ruleResources;
            ParamsDouble = new ParamDoubleCollection();
            ParamsLong = new ParamLongCollection();
            ParamsBool = new ParamBoolCollection();
            ParamsString = new ParamStringCollection();
        }

        private Part CurrentPart => (Part)(CurrentStructureId.IsNull ? CurrentPipeId : CurrentStructureId).GetObject(OpenMode.ForWrite);

        public void SetErrorMsgOnCurrentPart(string paramName, string message) => CurrentPart.RuleResults.Add(new[] { "error", paramName, message });

        public void SetDoubleOnCurrentPart(string paramName, double value) =>
            CurrentPart.RuleResults.Add(new[] { "value", paramName, StandIn.DrawingFiler.Format(System.Math.Round(value, 6)) });
    }
}
