using Autodesk.AutoCAD.Runtime;

namespace EvneDex
{
    public class EvneDexCommand
    {
        /// <summary>
        /// Opens the PELTELIN TRNS*port form.
        /// </summary>
        [CommandMethod("EvneDex")]
        public void ShowMainForm()
        {
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(new MainForm());
        }
    }
}
