// Test helper: the palette is WPF, which Mono lacks, so these commands do what its forms' buttons do, through the same
// plain classes and in the same order (the Pay Item buttons, StripingControl's Draw Stripes, DivergeControl's Draw
// Chevrons, SeparationControl's Draw Stripes). NETLOAD this DLL in the host to try them from a script.
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using PavementMarkingToolsCore.Drawing;
using PavementMarkingToolsCore.Properties;

namespace PavementMarkingToolsCore.Tests
{
    public class PaletteButtons
    {
        /// <summary>PMTPID: the pay item database's path, kept where Entity Manager keeps it (its registry value).</summary>
        [CommandMethod("PMTPID")]
        public static void SetPayItemDatabase()
        {
            string path = Active.Editor.GetString(new PromptStringOptions("\nPay item database: ") { AllowSpaces = true }).StringResult;
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Program.PIDHiveKeyPath)) key.SetValue("Custom", System.IO.Path.GetFullPath(path));
            PayItemDBUtility.PID = null;
        }

        /// <summary>PMTSET: a setting by name, then its value (what the forms' boxes write).</summary>
        [CommandMethod("PMTSET")]
        public static void SetSetting()
        {
            string name = Active.Editor.GetString("\nSetting: ").StringResult;
            string value = Active.Editor.GetString(new PromptStringOptions("\nValue: ") { AllowSpaces = true }).StringResult;
            Settings.Default[name] = Convert.ChangeType(value, Settings.Default[name].GetType(), System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>PMTPAYITEM: the stripe (00 to 05, or "chevron" / "separation" for the form's one pay item), then a pay
        /// item number and description, as picked in the pay item window.</summary>
        [CommandMethod("PMTPAYITEM")]
        public static void ChoosePayItem()
        {
            string slot = Active.Editor.GetString("\nStripe: ").StringResult;
            string id = Active.Editor.GetString("\nPay item: ").StringResult;
            string description = Active.Editor.GetString(new PromptStringOptions("\nDescription: ") { AllowSpaces = true }).StringResult;
            if (PayItemDBUtility.PID == null)
            {
                PayItemDBUtility.PID = new Common.PayitemDatabase();
                Program.aecdb = PayItemDBUtility.InitializeAECMergeDatabase();
            }
            var marking = new PavementMarking(PayItemDBUtility.pid.GetPayItem(id, description));
            switch (slot)
            {
                case "00": Program.Stripe00 = marking; break;
                case "01": Program.Stripe01 = marking; break;
                case "02": Program.Stripe02 = marking; break;
                case "03": Program.Stripe03 = marking; break;
                case "04": Program.Stripe04 = marking; break;
                case "05": Program.Stripe05 = marking; break;
                default: Program.iStripe = marking; break;
            }
        }

        /// <summary>PMTSTRIPING: Draw Stripes, by the striping method (userStripingMethod): for Entity Points the curve, then
        /// the start and end points on it; for Alignment the alignment, then the points; for Freeform Line the points, then
        /// Enter; for Freeform Arc the FFARC jig.</summary>
        [CommandMethod("PMTSTRIPING")]
        public static void DrawStripes() => DrawStriping.DrawByMethod();

        /// <summary>PMTDIVERGE / PMTSEPARATION: the two edges, then the start and end points on the first
        /// (Element 1, Element 2, Start and End Point boxes), then Draw.</summary>
        [CommandMethod("PMTDIVERGE")]
        public static void DrawChevrons() => DrawBetween(true);

        [CommandMethod("PMTSEPARATION")]
        public static void DrawSeparation() => DrawBetween(false);

        private static void DrawBetween(bool diverge)
        {
            Curve curve1 = null, curve2 = null;
            CurveUtility.PromptUserForCurve(ref curve1);
            CurveUtility.PromptUserForCurve(ref curve2);
            if (curve1 == null || curve2 == null) return;
            string mode = diverge ? Settings.Default.userDivergeMode : Settings.Default.userSeparationMode;
            Polyline centerLine;
            if (mode.Equals("Dynamic Placement", StringComparison.OrdinalIgnoreCase))
            {
                // DrawChevronsDynamically / DrawSeparationDynamically: the jig takes the two points on the first edge
                DivergeDynamicPlacementJig jig = diverge ? new DivergeDynamicPlacementJig(curve1, curve2) : new SeparationDynamicPlacementJig(curve1, curve2);
                while (!jig.IsComplete)
                {
                    if (Active.Editor.Drag(jig).Status != PromptStatus.OK) return;
                    if (!jig.AcceptCurrentPoint()) Active.Editor.WriteMessage("\nThe start and end points must be different.");
                }
                jig.DisposePreview();
                centerLine = CenterLineBetween2Plines.CreateDynamicCenterLineCurve(curve1, curve2, jig.StartPoint, jig.EndPoint);
            }
            else
            {
                Point3d start = Active.Editor.GetPoint("\nStart point: ").Value;
                Point3d end = Active.Editor.GetPoint("\nEnd point: ").Value;
                centerLine = CenterLineBetween2Plines.GetCenterLineCurve(curve1, curve2, start, end);
            }
            if (diverge) DivergeStripes.Draw(Program.iStripe, centerLine, curve1, curve2, Settings.Default.userDivergeAlignmentName);
            else SeparationStripes.DrawByEntity(Program.iStripe, centerLine, curve1, curve2, Settings.Default.userSeparationAlignmentName);
        }
    }
}
