// Stand-in for AutoCAD's Autodesk.AutoCAD.Internal.Utils (see stubs/AutoCAD): the command table (the host registers every
// [CommandMethod] and its built-in commands through AddCommand).
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        public static void AddCommand(string cmdGroupName, string cmdGlobalName, string cmdLocalName, CommandFlags cmdFlags, CommandCallback func) =>
            CommandLine.Commands[cmdGlobalName] = func;

        public static void RemoveCommand(string cmdGroupName, string cmdGlobalName) => CommandLine.Commands.Remove(cmdGlobalName);

        public static bool IsCommandDefined(string cmdName) => CommandLine.Commands.ContainsKey(cmdName.TrimStart('_', '.'));
    }
}
