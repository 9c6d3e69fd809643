// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PointMonitorEventArgs (see stubs/AutoCAD): raised while the cursor
// moves during a point prompt (the stand-in has no cursor, so only a caller that raises it does).
using System;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PointMonitorEventArgs : EventArgs
    {
        public PointMonitorEventArgs(InputPointContext context)
        {
            Context = context;
        }

        public InputPointContext Context { get; }

        /// <summary>The tool tip the handlers add (the editor prints it).</summary>
        internal readonly System.Text.StringBuilder ToolTip = new System.Text.StringBuilder();

        public void AppendToolTipText(string value) => ToolTip.Append(value);
    }
}
