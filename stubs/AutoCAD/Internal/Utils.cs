// Stand-in for AutoCAD's Autodesk.AutoCAD.Internal.Utils (see stubs/AutoCAD): the command table (the host registers every
// [CommandMethod] and its built-in commands through AddCommand).
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        public static void AddCommand(string cmdGroupName, string cmdGlobalName, string cmdLocalName, CommandFlags cmdFlags, CommandCallback func) =>
            CommandLine.Commands[cmdGlobalName] = func;

        public static void RemoveCommand(string cmdGroupName, string cmdGlobalName) => CommandLine.Commands.Remove(cmdGlobalName);

        /// <summary>The newest entity of the active drawing's model or paper space that is not erased (ObjectId.Null when none).</summary>
        public static ObjectId EntLast()
        {
            Database db = Application.DocumentManager.MdiActiveDocument?.Database;
            if (db == null) return ObjectId.Null;
            Entity last = db.Objects.Values.OfType<Entity>()
                .Where(e => !e.IsErased && e.OwnerId.Target is BlockTableRecord space && space.IsLayout)
                .OrderBy(e => e.HandleValue).LastOrDefault();
            return last?.ObjectId ?? ObjectId.Null;
        }

        /// <summary>Nothing to flush: the stand-in draws nothing on screen.</summary>
        public static void FlushGraphics() { }

        public static bool IsCommandDefined(string cmdName) => CommandLine.Commands.ContainsKey(cmdName.TrimStart('_', '.'));
    
        /// <summary>No drawing window here: the command line has the focus already.</summary>
        public static void SetFocusToDwgView() { }
    }
}
