// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Network (see stubs/Civil3D): a pipe network, its parts list and the
// rules of its parts, each a class of a plug-in DLL with its parameter values (name, value, type double/long/bool/string,
// and the resource id the rule may look the name up by). ApplyRules runs them on parts the way Civil 3D does: for each part,
// every rule of its domain gets a PipeNetworkState for that part (GetInputParameters, then the drawing's values), in layout
// mode ApplyRule, then ValidateRule; what they record stays on the part. AddStructure places a structure from a parts list
// size and applies its rules. In the drawing file:
//   <Network name="Storm" partsList="70" layoutMode="true">
//     <rule domain="Structure" dll="019_JalreTec/src/bin/Debug/JalreTec.dll" class="JalreTec.StructureDepthRule">
//       <param name="Maximum Structure Depth" value="8" />   <param name="Pick Tolerance" value="0.5" resource="104" />
//     </rule>
//   </Network>
// DLL paths are relative to the folder holding All.slnx (or absolute).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Runtime;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Network : Entity
    {
        private List<XElement> rules = new List<XElement>();
        private string partsList = "";

        /// <summary>Whether parts are being laid out (rules' apply runs), as while the layout tools place them.</summary>
        public bool IsInLayoutMode { get; set; } = true;

        public ObjectId PartsListId => Refs.Find(Database, partsList);

        /// <summary>Adds a network to the document's drawing; a name already taken gets a number.</summary>
        public static ObjectId Create(CivilDocument document, ref string networkName)
        {
            Database db = document.Database;
            var names = Refs.ModelSpace<Network>(db).Select(n => n.Name).ToList();
            string name = networkName;
            for (int i = 1; names.Contains(name); i++) name = networkName + " (" + i + ")";
            networkName = name;
            return Append(db, new Network { Name = name });
        }

        private static ObjectId Append(Database db, Entity entity)
        {
            var table = (BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead);
            var space = (BlockTableRecord)table[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForWrite);
            entity.SetDatabaseDefaults(db);
            ObjectId id = space.AppendEntity(entity);
            db.TransactionManager.AddNewlyCreatedDBObject(entity, true);
            return id;
        }

        /// <summary>Places a structure of the family's size (rim at location) in this network; applyRules runs the rules on it.</summary>
        public void AddStructure(ObjectId partFamilyId, ObjectId partSizeId, Point3d location, double rotation, ref ObjectId newStructureId, bool applyRules)
        {
            var family = (PartFamily)partFamilyId.GetObject(OpenMode.ForRead);
            var size = (PartSize)partSizeId.GetObject(OpenMode.ForRead);
            var structure = new Structure
            {
                Location = location, Rotation = rotation, PartType = family.PartType, RimToSumpHeight = size.Height, Height = size.Height,
                DiameterOrWidth = size.DiameterOrWidth, InnerDiameterOrWidth = size.InnerDiameterOrWidth, FloorThickness = size.FloorThickness,
                NetworkId = ObjectId
            };
            structure.TakeSize(size);
            structure.Name = "Structure - (" + (Refs.ModelSpace<Structure>(Database).Count() + 1) + ")";
            newStructureId = Append(Database, structure);
            if (applyRules) ApplyRules(new[] { newStructureId });
        }

        /// <summary>Runs the rules on each part (of this network) and gives one line per part of what they recorded.</summary>
        public IList<string> ApplyRules(IEnumerable<ObjectId> partIds)
        {
            var report = new List<string>();
            var state = new PipeNetworkState { IsInLayoutMode = IsInLayoutMode };
            CivilApplication.GetCivilDocument(Database).NetworkState = state;
            foreach (ObjectId id in partIds)
            {
                var part = (Part)id.GetObject(OpenMode.ForWrite);
                part.RuleResults.Clear();
                bool isStructure = part is Structure;
                state.CurrentStructureId = isStructure ? id : ObjectId.Null;
                state.CurrentPipeId = isStructure ? ObjectId.Null : id;
                var active = rules.Where(r => (string)r.Attribute("domain") == (isStructure ? "Structure" : "Pipe")).Select(r => new { r, rule = Corridor.Create(r) }).ToList();
                foreach (string entryPoint in new[] { "ApplyRule", "ValidateRule" })
                {
                    if (entryPoint == "ApplyRule" && !state.IsInLayoutMode) continue;
                    // what validation finds after the apply is what the part shows (with any rule that failed)
                    if (entryPoint == "ValidateRule") part.RuleResults.RemoveAll(r => r[0] != "failure");
                    foreach (var item in active)
                    {
                        state.Reset((item.r.Elements("param").Where(p => p.Attribute("resource") != null)
                            .ToDictionary(p => (string)p.Attribute("resource"), p => (string)p.Attribute("name"))));
                        try
                        {
                            Call(item.rule, "GetInputParameters", state);
                            SetInputs(item.r, state);
                            Call(item.rule, entryPoint, state);
                        }
                        catch (Exception e)
                        {
                            Exception inner = e is TargetInvocationException t && t.InnerException != null ? t.InnerException : e;
                            ((Part)id.GetObject(OpenMode.ForWrite)).RuleResults.Add(new[] { "failure", (string)item.r.Attribute("class"), inner.GetType().Name + ": " + inner.Message });
                        }
                    }
                }
                report.Add(part.Name + ": " + (part.RuleResults.Count == 0 ? "no rule results" :
                    string.Join("; ", part.RuleResults.Select(r => r[1] + (r[0] == "value" ? " = " : " error: ") + r[2]))));
            }
            return report;
        }

        private static void Call(object rule, string entryPoint, PipeNetworkState state) =>
            rule.GetType().GetMethod(entryPoint, new[] { typeof(PipeNetworkState) }).Invoke(rule, new object[] { state });

        private static void SetInputs(XElement rule, PipeNetworkState state)
        {
            foreach (XElement param in rule.Elements("param"))
            {
                string name = (string)param.Attribute("name"), value = (string)param.Attribute("value");
                switch ((string)param.Attribute("type") ?? "double")
                {
                    case "long": state.ParamsLong.Add(name, int.Parse(value, CultureInfo.InvariantCulture)); break;
                    case "bool": state.ParamsBool.Add(name, bool.Parse(value)); break;
                    case "string": state.ParamsString.Add(name, value); break;
                    default: state.ParamsDouble.Add(name, double.Parse(value, CultureInfo.InvariantCulture)); break;
                }
            }
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            if (partsList != "") filer.Write("partsList", partsList);
            filer.Write("layoutMode", IsInLayoutMode);
            foreach (XElement r in rules) filer.Element.Add(new XElement(r));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            partsList = filer.ReadString("partsList", "");
            IsInLayoutMode = filer.ReadBool("layoutMode", true);
            rules = filer.Element.Elements("rule").Select(e => new XElement(e)).ToList();
        }
    }
}
