// The stand-in host program's start: mono stubs/Host/bin/Debug/Host.exe [/i drawing] [/s script] [/p plugin-list]
// Without /s the script is read from standard input; without /p the list is stubs/Host/plugins.txt.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Host
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (!AppDomain.CurrentDomain.IsDefaultAppDomain()) return Run(args);
            // AutoCAD has no managed entry assembly, so Assembly.GetEntryAssembly() (and VB's My.Application.Info) describe
            // the plug-in there; in a domain of its own this program has none either.
            AppDomain domain = AppDomain.CreateDomain("Host", null, AppDomain.CurrentDomain.SetupInformation);
            domain.SetData("args", args);
            domain.DoCallBack(RunInDomain);
            return (int)domain.GetData("exitCode");
        }

        private static void RunInDomain() =>
            AppDomain.CurrentDomain.SetData("exitCode", Run((string[])AppDomain.CurrentDomain.GetData("args")));

        private static int Run(string[] args)
        {
            string drawing = null, script = null, plugins = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i].ToLowerInvariant())
                {
                    case "/i": drawing = args[i + 1]; break;
                    case "/s": script = args[i + 1]; break;
                    case "/p": plugins = args[i + 1]; break;
                    default:
                        Console.Error.WriteLine("usage: Host.exe [/i drawing] [/s script] [/p plugin-list]");
                        return 2;
                }
            }
            var session = new Session(Console.Out);
            session.LoadPluginList(plugins ?? Path.Combine(Session.RepositoryRoot, "stubs", "Host", "plugins.txt"));
            session.Open(drawing);
            session.Run(script == null ? ReadAll(Console.In).ToArray() : File.ReadAllLines(script));
            Console.WriteLine();
            // windows the parts left open (palettes) are disposed here, not by finalizers (Mono's WinForms crashes there)
            foreach (System.Windows.Forms.Form form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList()) form.Dispose();
            return 0;
        }

        private static IEnumerable<string> ReadAll(TextReader reader)
        {
            for (string line = reader.ReadLine(); line != null; line = reader.ReadLine()) yield return line;
        }
    }
}
