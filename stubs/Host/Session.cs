// The host's session, also for tests: load plug-ins (the list file, a DLL or an assembly already loaded), open a drawing
// (or start a new one), run script lines and get back what the command line printed.
//   var session = new Session();
//   session.Load(typeof(SomePluginClass).Assembly);
//   session.Open("tests/X.Tests/drawing.xml");
//   string printed = session.Run("SOMECOMMAND", "1,2", "LIST", "ALL", "");
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using StandIn;

namespace Host
{
    public sealed class Session
    {
        private readonly TextWriter echo;

        /// <summary>echo: where printed text also goes as it is printed (the program passes standard output).</summary>
        public Session(TextWriter echo = null)
        {
            this.echo = echo;
            foreach (Assembly standIn in StandIns) ObjectTypes.Add(standIn);
            BuiltInCommands.Register();
        }

        /// <summary>Stand-ins whose object kinds drawings may hold (loaded before any plug-in asks for them).</summary>
        private static readonly Assembly[] StandIns = { typeof(Autodesk.Civil.DatabaseServices.Assembly).Assembly };

        /// <summary>The folder holding All.slnx, found upwards from this program's folder.</summary>
        public static string RepositoryRoot
        {
            get
            {
                var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                while (dir != null && !File.Exists(Path.Combine(dir.FullName, "All.slnx"))) dir = dir.Parent;
                return dir?.FullName ?? throw new DirectoryNotFoundException("no All.slnx above " + AppDomain.CurrentDomain.BaseDirectory);
            }
        }

        public Document Document => Application.DocumentManager.MdiActiveDocument;

        /// <summary>Loads each DLL the list names (one a line, relative to the repository root, '#' comments).</summary>
        public string LoadPluginList(string listFile) => Capture(() =>
        {
            foreach (string line in File.ReadAllLines(listFile).Select(l => l.Trim()).Where(l => l.Length > 0 && !l.StartsWith("#")))
                PluginLoader.Load(Path.Combine(RepositoryRoot, line));
        });

        public string Load(string dllPath) => Capture(() => PluginLoader.Load(dllPath));

        public string Load(Assembly assembly) => Capture(() => PluginLoader.Load(assembly));

        /// <summary>Opens the drawing file (the stand-in's format) as the active document; null starts a new drawing.</summary>
        public string Open(string drawingPath) => Capture(() =>
        {
            if (drawingPath == null) Application.DocumentManager.New();
            else Application.DocumentManager.Open(drawingPath);
        });

        /// <summary>Runs the lines as a script and returns what was printed.</summary>
        public string Run(params string[] lines) => Capture(() =>
        {
            if (Document == null) Application.DocumentManager.New();
            CommandLine.RunScript(lines);
        });

        /// <summary>Does what a form's button does (click) with the lines answering the prompts it shows (a prompt left
        /// without a line is cancelled) and returns what was printed.</summary>
        public string Click(Action click, params string[] answers) => Capture(() =>
        {
            int pending = CommandLine.Answer(answers);
            try
            {
                click();
            }
            finally
            {
                CommandLine.DropAnswers(pending);
            }
        });

        private string Capture(Action action)
        {
            TextWriter old = CommandLine.Output;
            var captured = new StringWriter();
            CommandLine.Output = echo == null ? (TextWriter)captured : new Tee(captured, echo);
            try
            {
                action();
            }
            finally
            {
                CommandLine.Output = old;
            }
            return captured.ToString();
        }

        private sealed class Tee : TextWriter
        {
            private readonly TextWriter a, b;

            public Tee(TextWriter a, TextWriter b)
            {
                this.a = a;
                this.b = b;
            }

            public override System.Text.Encoding Encoding => a.Encoding;

            public override void Write(char value)
            {
                a.Write(value);
                b.Write(value);
            }

            public override void Write(string value)
            {
                a.Write(value);
                b.Write(value);
            }
        }
    }
}
