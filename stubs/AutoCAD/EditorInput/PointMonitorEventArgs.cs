// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PointMonitorEventArgs (see stubs/AutoCAD): raised when a point prompt
// takes its answer (the stand-in's cursor only moves there).
using System;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PointMonitorEventArgs : EventArgs
    {
        internal PointMonitorEventArgs(InputPointContext context)
        {
            Context = context;
        }

        public InputPointContext Context { get; }
    }
}
