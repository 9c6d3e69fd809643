// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.CommandEventArgs (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class CommandEventArgs : EventArgs
    {
        internal CommandEventArgs(string globalCommandName)
        {
            GlobalCommandName = globalCommandName;
        }

        /// <summary>The command's name in capitals.</summary>
        public string GlobalCommandName { get; }
    }
}
