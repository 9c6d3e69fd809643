// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.Core.Application (see stubs/AutoCAD): the documents and the
// system variables (a drawing's own header variables first, then the session's).
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        private static readonly Dictionary<string, object> sessionVariables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            ["CMDECHO"] = (short)1,
            ["FILEDIA"] = (short)1,
            ["OSMODE"] = (short)4133
        };

        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();

        public static object GetSystemVariable(string name)
        {
            Dictionary<string, object> variables = Owner(name);
            if (variables == null) throw new Runtime.Exception(ErrorStatus.InvalidInput, "unknown system variable " + name);
            return variables[name];
        }

        public static void SetSystemVariable(string name, object value)
        {
            Dictionary<string, object> variables = Owner(name);
            if (variables == null) throw new Runtime.Exception(ErrorStatus.InvalidInput, "unknown system variable " + name);
            variables[name] = Convert.ChangeType(value, variables[name].GetType(), System.Globalization.CultureInfo.InvariantCulture);
        }

        private static Dictionary<string, object> Owner(string name)
        {
            Dictionary<string, object> drawing = DocumentManager.MdiActiveDocument?.Database.Variables;
            if (drawing != null && drawing.ContainsKey(name)) return drawing;
            return sessionVariables.ContainsKey(name) ? sessionVariables : null;
        }

        /// <summary>The stand-in has no screen to refresh.</summary>
        public static void UpdateScreen() { }

        /// <summary>AutoCAD's alert box; the stand-in prints it on the command line so that a script never waits on it.</summary>
        public static void ShowAlertDialog(string message) => StandIn.CommandLine.Write("\n[Alert] " + message);
    }
}
