using Autodesk.AutoCAD.Runtime;

namespace MelvoVik
{
    /// <summary>
    /// The command that opens the line calculator.
    /// </summary>
    public class Commands
    {
        /// <summary>
        /// True while the line calculator is open, so the command opens only one; the form clears it when it closes.
        /// </summary>
        public static bool IsWindowRunning { get; set; }

        [CommandMethod("MelvoVik")]
        public static void ShowLineCalculator()
        {
            if (IsWindowRunning) return;
            IsWindowRunning = true;
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(new LineForm());
        }
    }
}
