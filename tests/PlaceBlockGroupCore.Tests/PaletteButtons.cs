// Test helper: the palette is WPF, which Mono lacks, so these commands do what its buttons do, through the same plain
// classes and in the same order (PlaceBlockGroupForm: Browse*Cell, ButtonSelectEntityDWG, alignment and station boxes,
// ButtonPlacePattern -> DrawPattern, Save/Load Pattern, Edit, Update). NETLOAD this DLL in the host to try them from a script.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using PlaceBlockGroupCore.Drawing;
using PlaceBlockGroupCore.Properties;

namespace PlaceBlockGroupCore.Tests
{
    public class PaletteButtons
    {
        public static readonly Dictionary<string, Common.Block> Cells = new Dictionary<string, Common.Block>();
        public static Curve Path;
        public static Point3d? Begin, End;
        public static Alignment SelectedAlignment;
        public static Point3d? UpdatePoint;
        public static string MatchedGroupNumber = "";

        /// <summary>PBGSET: a setting by name, then its value (what the palette's boxes write).</summary>
        [CommandMethod("PBGSET")]
        public static void SetSetting()
        {
            string name = Active.Editor.GetString("\nSetting: ").StringResult;
            string value = Active.Editor.GetString(new PromptStringOptions("\nValue: ") { AllowSpaces = true }).StringResult;
            Settings.Default[name] = Convert.ChangeType(value, Settings.Default[name].GetType(), System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>PBGCELL: Upstream, Center or Downstream, then a pay item number and description, as picked in the pay
        /// item window (standard block).</summary>
        [CommandMethod("PBGCELL")]
        public static void ChooseCell()
        {
            string position = Active.Editor.GetString("\nPosition: ").StringResult;
            string id = Active.Editor.GetString("\nPay item: ").StringResult;
            string description = Active.Editor.GetString(new PromptStringOptions("\nDescription: ") { AllowSpaces = true }).StringResult;
            if (PayItemDBUtility.PID == null)
            {
                PayItemDBUtility.PID = new Common.PayitemDatabase();
                Program.aecdb = PayItemDBUtility.InitializeAECMergeDatabase();
            }
            Cells[position] = Common.BlockUtility.BuildPIBlock(PayItemDBUtility.pid.GetPayItem(id, description), position);
            Settings.Default[position + "BlockType"] = "Standard";
        }

        /// <summary>PBGCUSTOM: Upstream, Center or Downstream, then a library drawing, a block in it, a pay item number,
        /// description and unit (Custom block: cell selector and custom boxes).</summary>
        [CommandMethod("PBGCUSTOM")]
        public static void ChooseCustomCell()
        {
            string position = Active.Editor.GetString("\nPosition: ").StringResult;
            string library = Active.Editor.GetString(new PromptStringOptions("\nLibrary: ") { AllowSpaces = true }).StringResult;
            string name = Active.Editor.GetString("\nBlock: ").StringResult;
            string id = Active.Editor.GetString("\nPay item: ").StringResult;
            string description = Active.Editor.GetString(new PromptStringOptions("\nDescription: ") { AllowSpaces = true }).StringResult;
            string unit = Active.Editor.GetString("\nUnit: ").StringResult;
            if (PayItemDBUtility.PID == null) PayItemDBUtility.PID = new Common.PayitemDatabase();

            Common.Block block = Common.BlockUtility.CreateCustomBlock(library, name, "Custom " + position);
            block.Id = block.payitem.attributes.Id = id;
            block.Description = block.payitem.attributes.Description = description;
            block.UnitOfMeasure = unit;
            block.IsStandardBlock = false;
            block.Offset = Settings.Default["custom" + position + "Offset"].ToString();
            block.Spacing = position == "Center" ? string.Empty : Settings.Default["custom" + position + "Spacing"].ToString();
            block.Field = (string)Settings.Default["Custom" + position + "Field"];
            block.payitem.attributes.Block = name;
            block.payitem.attributes.BlockScale = "1.0";
            block.payitem.attributes.BlockLibrary = block.LibraryFileName;
            block.TryFillMissingBlockAttributes();
            Cells[position] = block;
            Settings.Default[position + "BlockType"] = "Custom";
        }

        /// <summary>PBGPATH: the curve to follow (Select Entity), or with userEnableAlignment an alignment.</summary>
        [CommandMethod("PBGPATH")]
        public static void ChoosePath()
        {
            if (Settings.Default.userEnableAlignment)
            {
                if (!Common.AlignmentUtility.PromptUserForAlignment(out Alignment alignment)) return;
                Settings.Default.userSelectedAlignment = alignment.Name;
                SelectedAlignment = alignment;
                Path = alignment.BaseCurve;
            }
            else
            {
                Curve curve = null;
                string message = "";
                CurveUtility.PromptUserForCurve(ref curve, ref message);
                Path = curve;
            }
            Begin = End = null;
        }

        /// <summary>PBGSTATIONS: begin and end stations ("10+20") on the chosen alignment.</summary>
        [CommandMethod("PBGSTATIONS")]
        public static void ChooseStations()
        {
            foreach (bool begin in new[] { true, false })
            {
                string text = Active.Editor.GetString(begin ? "\nBegin station: " : "\nEnd station: ").StringResult;
                if (!Common.AlignmentUtility.ParseStation(text, out double station)) return;
                Point3d point = SelectedAlignment.GetPointAtDist(station - SelectedAlignment.StartingStation);
                if (begin) Begin = point; else End = point;
            }
        }

        /// <summary>PBGPLACE: Place Pattern.</summary>
        [CommandMethod("PBGPLACE")]
        public static void PlacePattern() => Place(false);

        public static void Place(bool fromUpdate)
        {
            if (!DrawPatternUtility.TryValidateDrawableCurve(Path, out string _, out string error))
            {
                Active.InfoMessage(error);
                return;
            }
            Point3d sidePoint = UpdatePoint ?? Point3d.Origin;
            if (!fromUpdate || Settings.Default.userSelectSide)
            {
                PromptPointResult side = Active.Editor.GetPoint("\n Specify point on side to offset.");
                if (side.Status != PromptStatus.OK) return;
                sidePoint = side.Value;
            }

            string groupNumber = "G" + Guid.NewGuid().ToString("N").Substring(0, 8);
            Common.Block Prepare(string position, double offset, double spacing, string field, bool enabled)
            {
                if (!enabled || !Cells.TryGetValue(position, out Common.Block block)) return null;
                if (block.IsStandardBlock)
                {
                    block.Offset = offset.ToString();
                    block.Spacing = spacing.ToString();
                    block.Position = position;
                    block.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
                    block.Field = field;
                }
                block.GroupNameForXData = groupNumber;
                block.UseAlignment = Settings.Default.userEnableAlignment;
                block.SourceEntityHandle = Path.Handle.ToString();
                return block;
            }
            Settings s = Settings.Default;
            Common.Block center = Prepare("Center", s.userCenterOffset, 0, s.userCenterField, true);
            Common.Block upstream = Prepare("Upstream", s.userUpstreamOffset, s.userUpstreamSpacing, s.userUpstreamField, s.userEnableUpstreamCell);
            Common.Block downstream = Prepare("Downstream", s.userDownstreamOffset, s.userDownstreamSpacing, s.userDownstreamField, s.userEnableDownstreamCell);

            var context = new DrawContext
            {
                CurveEntity = Path,
                UpstreamBlock = upstream,
                CenterBlock = center,
                DownstreamBlock = downstream,
                BeginPoint = Begin ?? Path.StartPoint,
                EndPoint = End ?? Path.EndPoint,
                SideOfCurveSelectedPoint = sidePoint,
                UpstreamStateEnabled = s.userEnableUpstreamCell,
                DownstreamStateEnabled = s.userEnableDownstreamCell,
                IsCenterDrawable = Common.BlockUtility.IsBlockDrawable(center, verbose: true),
                IsUpstreamDrawable = Common.BlockUtility.IsBlockDrawable(upstream, verbose: true),
                IsDownstreamDrawable = Common.BlockUtility.IsBlockDrawable(downstream, verbose: true)
            };
            new Draw(context).Execute();
        }

        /// <summary>PBGSAVE: Save Pattern (a file dialog asks where).</summary>
        [CommandMethod("PBGSAVE")]
        public static void SavePattern()
        {
            Settings s = Settings.Default;
            Cells.TryGetValue("Upstream", out Common.Block upstream);
            Cells.TryGetValue("Downstream", out Common.Block downstream);
            var pattern = new Pattern(new PatternContext
            {
                UpstreamBlock = s.userEnableUpstreamCell ? upstream : null,
                UpstreamEnableState = s.userEnableUpstreamCell,
                CenterBlock = Cells["Center"],
                DownstreamBlock = s.userEnableDownstreamCell ? downstream : null,
                DownstreamEnableState = s.userEnableDownstreamCell
            });
            Active.InfoMessage("Save Pattern: " + pattern.Save());
        }

        /// <summary>PBGOPEN: Load Pattern (a file dialog asks which), filling the cells and their settings.</summary>
        [CommandMethod("PBGOPEN")]
        public static void OpenPattern()
        {
            UIUtility.Status status = Pattern.Open(out Pattern pattern);
            Active.InfoMessage("Load Pattern: " + status);
            if (pattern?.CenterBlock == null) return;
            Settings.Default.userEnableUpstreamCell = pattern.UpstreamCellEnableState;
            Settings.Default.userEnableDownstreamCell = pattern.DownstreamCellEnableState;
            Load("Center", pattern.CenterBlock);
            if (pattern.UpstreamCellEnableState) Load("Upstream", pattern.UpstreamBlock);
            if (pattern.DownstreamCellEnableState) Load("Downstream", pattern.DownstreamBlock);
        }

        /// <summary>What the standard block loaders keep of a block from a pattern or a placed group.</summary>
        private static void Load(string position, Common.Block block)
        {
            if (block == null) return;
            Cells[position] = block;
            Settings.Default[position + "BlockType"] = "Standard";
            Settings.Default["user" + position + "Offset"] = double.TryParse(block.Offset, out double offset) ? offset : 0;
            if (position != "Center") Settings.Default["user" + position + "Spacing"] = double.TryParse(block.Spacing, out double spacing) ? spacing : 0;
            Settings.Default["user" + position + "Field"] = block.Field ?? "";
        }

        /// <summary>PBGEDIT: Edit: pick one placed block; its group's blocks fill the cells.</summary>
        [CommandMethod("PBGEDIT")]
        public static void Edit()
        {
            var options = new PromptEntityOptions("\nSelect one block to edit: ");
            options.SetRejectMessage("\nSelected object must be a block.");
            options.AddAllowedClass(typeof(BlockReference), true);
            PromptEntityResult picked = Active.Editor.GetEntity(options);
            if (picked.Status != PromptStatus.OK) return;

            UpdatePoint = Common.BlockUtility.GetInsertionPoint(picked.ObjectId, out Point3d insertion) ? insertion : (Point3d?)null;
            MatchedGroupNumber = Common.BlockUtility.GetXData(picked.ObjectId).TryGetValue("GroupNumber", out string group) ? group : "";
            Path = null;
            var loaded = new HashSet<string>();
            foreach (Common.Block block in Common.BlockUtility.FindAllBlocksInDrawing(MatchedGroupNumber))
                if (loaded.Add(block.Position)) Load(block.Position, block);
            Active.InfoMessage("Edit: group " + MatchedGroupNumber);
        }

        /// <summary>PBGUPDATE: Update: the source curve back from the block's XData, the group erased and placed again.</summary>
        [CommandMethod("PBGUPDATE")]
        public static void Update()
        {
            if (Path == null)
            {
                Common.Block source = Cells["Center"];
                using (Transaction tr = Active.StartTransaction)
                {
                    ObjectId id = Active.Database.GetObjectId(false, new Handle(Convert.ToInt64(source.SourceEntityHandle, 16)), 0);
                    Path = tr.GetObject(id, OpenMode.ForRead) as Curve;
                    tr.Commit();
                }
            }
            if (string.IsNullOrWhiteSpace(MatchedGroupNumber)) { Active.InfoMessage("No valid group number found."); return; }
            using (Transaction tr = Active.StartTransaction)
            {
                PromptSelectionResult all = Active.Editor.SelectAll(new SelectionFilter(new[] { new TypedValue((int)DxfCode.ExtendedDataRegAppName, Common.BlockUtility.PeltelinEMX) }));
                foreach (ObjectId id in all.Value.GetObjectIds())
                    if (Common.BlockUtility.GetXData(id).TryGetValue("GroupNumber", out string group) && group.Equals(MatchedGroupNumber, StringComparison.OrdinalIgnoreCase))
                        tr.GetObject(id, OpenMode.ForWrite).Erase();
                tr.Commit();
            }
            Place(UpdatePoint != null);
            MatchedGroupNumber = "";
        }
    }
}
