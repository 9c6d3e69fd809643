// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PointMonitorEventArgs (see stubs/AutoCAD): the cursor's point (in a
// script, the point answered) and the tool tip the handlers add to it.
using System.Text;

namespace Autodesk.AutoCAD.EditorInput
{
    public sealed class PointMonitorEventArgs : System.EventArgs
    {
        internal readonly StringBuilder ToolTip = new StringBuilder();

        internal PointMonitorEventArgs(InputPointContext context)
        {
            Context = context;
        }

        public InputPointContext Context { get; }

        public void AppendToolTipText(string value) => ToolTip.Append(value);
    }
}
