// Test helper: the palette is WPF, which Mono lacks, so these commands do what its buttons do, through the same plain
// classes and in the same order (PlaceBlockGroupForm: Browse*Cell, ButtonSelectEntityDWG, alignment and station boxes,
// ButtonPlacePattern -> DrawPattern). NETLOAD this DLL in the host to try the placement from a script.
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
        public static void Place()
        {
            if (!DrawPatternUtility.TryValidateDrawableCurve(Path, out string _, out string error))
            {
                Active.InfoMessage(error);
                return;
            }
            PromptPointResult side = Active.Editor.GetPoint("\n Specify point on side to offset.");
            if (side.Status != PromptStatus.OK) return;

            string groupNumber = "G" + Guid.NewGuid().ToString("N").Substring(0, 8);
            Common.Block Prepare(string position, double offset, double spacing, string field, bool enabled)
            {
                if (!enabled || !Cells.TryGetValue(position, out Common.Block block)) return null;
                block.Offset = offset.ToString();
                block.Spacing = spacing.ToString();
                block.Position = position;
                block.GroupNameForXData = groupNumber;
                block.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
                block.UseAlignment = Settings.Default.userEnableAlignment;
                block.SourceEntityHandle = Path.Handle.ToString();
                block.Field = field;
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
                SideOfCurveSelectedPoint = side.Value,
                IsCenterDrawable = Common.BlockUtility.IsBlockDrawable(center, verbose: true),
                IsUpstreamDrawable = Common.BlockUtility.IsBlockDrawable(upstream, verbose: true),
                IsDownstreamDrawable = Common.BlockUtility.IsBlockDrawable(downstream, verbose: true)
            };
            new Draw(context).Execute();
        }
    }
}
