// The stand-in's command line: the command table, the script's pending input lines (commands and answers to prompts) and
// the output the editor writes. Everything begins with "\n", as on AutoCAD's command line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;

namespace StandIn
{
    public static class CommandLine
    {
        internal static readonly Dictionary<string, CommandCallback> Commands = new Dictionary<string, CommandCallback>(StringComparer.OrdinalIgnoreCase);
        private static readonly LinkedList<string> input = new LinkedList<string>();
        private static readonly List<string> queued = new List<string>();
        private static int running;

        /// <summary>The host's commands that stand for a user's action in a window (a click): they raise no command events.</summary>
        public static readonly HashSet<string> WindowActions = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Where editor messages go (standard output unless the host captures them).</summary>
        public static TextWriter Output { get; set; } = Console.Out;

        public static void Write(string text) => Output.Write(text);

        /// <summary>Runs the lines: each is a command name, or the answer to the prompt that the running command shows.</summary>
        public static void RunScript(IEnumerable<string> lines)
        {
            foreach (string line in lines) input.AddLast(line);
            while (input.Count > 0)
            {
                string line = Read().Trim();
                if (line.Length > 0)
                {
                    Execute(line);
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.OnIdle();
                }
            }
        }

        /// <summary>Lines typed ahead: the next prompts take them (a window's pick or selection outside a command).</summary>
        public static void TypeAhead(params string[] lines)
        {
            foreach (string line in lines) input.AddLast(line);
        }

        /// <summary>Runs one command now; the inputs go ahead of the script's lines.</summary>
        public static void Execute(string name, IEnumerable<string> inputs)
        {
            LinkedListNode<string> first = input.First;
            foreach (string line in inputs)
                if (first == null) input.AddLast(line);
                else input.AddBefore(first, line);
            Execute(name);
        }

        public static void Execute(string name)
        {
            string global = name.TrimStart('_', '.', '-');
            Write("\nCommand: " + name);
            if (!Commands.TryGetValue(global, out CommandCallback command))
            {
                if (SetVariable(global)) return;
                Write("\nUnknown command \"" + global.ToUpperInvariant() + "\".");
                return;
            }
            Document doc = WindowActions.Contains(global) ? null : Application.DocumentManager.MdiActiveDocument;
            doc?.OnCommand(global, "WillStart");
            running++;
            try
            {
                command();
                doc?.OnCommand(global, "Ended");
            }
            catch (Exception e)
            {
                Exception inner = e is System.Reflection.TargetInvocationException && e.InnerException != null ? e.InnerException : e;
                Write("\n" + inner.GetType().Name + ": " + inner.Message);
                doc?.OnCommand(global, "Failed");
            }
            finally
            {
                running--;
            }
            LinkedListNode<string> first = input.First;
            foreach (string line in queued)
                if (first == null) input.AddLast(line);
                else input.AddBefore(first, line);
            queued.Clear();
            if (System.Windows.Forms.Application.OpenForms.Count > 0) System.Windows.Forms.Application.DoEvents();
        }

        /// <summary>Puts lines ahead of the script's to answer the prompts of what runs outside a command (a form's button);
        /// returns how many lines were pending before.</summary>
        internal static int Answer(IEnumerable<string> lines)
        {
            int before = input.Count;
            foreach (string line in lines.Reverse()) input.AddFirst(line);
            return before;
        }

        /// <summary>Drops answers that were not asked for, down to the given count of pending lines.</summary>
        internal static void DropAnswers(int keep)
        {
            while (input.Count > keep) input.RemoveFirst();
        }

        /// <summary>The next script line without taking it, or null.</summary>
        internal static string Peek() => input.First?.Value;

        /// <summary>The next script line, or null when the script has ended.</summary>
        internal static string Read()
        {
            if (input.Count == 0) return null;
            string line = input.First.Value;
            input.RemoveFirst();
            return line;
        }

        /// <summary>
        /// SendStringToExecute: runs when the current command ends, or at once when none runs (sent from a window); a space or
        /// newline ends each item, as typed. ESC cancels nothing here (no command waits); "(command "A" "B")" sends A, B.
        /// </summary>
        internal static void Queue(string text)
        {
            text = text.Replace("\u001b", "");
            System.Text.RegularExpressions.Match lisp = System.Text.RegularExpressions.Regex.Match(text.Trim(), @"^\(command\s+(.*)\)$");
            List<string> items;
            if (lisp.Success)
                items = System.Text.RegularExpressions.Regex.Matches(lisp.Groups[1].Value, "\"([^\"]*)\"|(\\S+)").Cast<System.Text.RegularExpressions.Match>()
                    .Select(m => m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value).ToList();
            else
            {
                string[] typed = text.Replace("\r", "").Split(' ', '\n');
                items = (text.EndsWith(" ") || text.EndsWith("\n") ? typed.Take(typed.Length - 1) : typed).ToList();
            }
            if (running > 0)
            {
                queued.AddRange(items);
                return;
            }
            var script = new List<string>(input);
            input.Clear();
            foreach (string item in items) input.AddLast(item);
            while (input.Count > 0)
            {
                string line = Read().Trim();
                if (line.Length > 0) Execute(line);
            }
            foreach (string line in script) input.AddLast(line);
        }

        /// <summary>A system variable's name entered as a command: asks for its new value.</summary>
        private static bool SetVariable(string name)
        {
            object old;
            try
            {
                old = Application.GetSystemVariable(name);
            }
            catch (Autodesk.AutoCAD.Runtime.Exception)
            {
                return false;
            }
            string value = Read();
            Write("\nEnter new value for " + name.ToUpperInvariant() + " <" + old + ">: " + (value ?? "*Cancel*"));
            if (!string.IsNullOrEmpty(value)) Application.SetSystemVariable(name, value.Trim());
            return true;
        }
    }
}
