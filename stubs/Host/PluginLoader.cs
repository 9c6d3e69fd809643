// The host's loader (AutoCAD's NETLOAD): loads a plug-in assembly once, calls its IExtensionApplication.Initialize and
// registers its [CommandMethod]s, static or instance (one instance per document), from C# and VB alike.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Host
{
    public static class PluginLoader
    {
        private static readonly HashSet<Assembly> loaded = new HashSet<Assembly>();
        private static readonly Dictionary<KeyValuePair<Type, Document>, object> instances = new Dictionary<KeyValuePair<Type, Document>, object>();

        public static void Load(string dllPath)
        {
            if (!File.Exists(dllPath))
            {
                CommandLine.Write("\nCannot load " + dllPath + ": file not found (build it first).");
                return;
            }
            Load(Assembly.LoadFrom(Path.GetFullPath(dllPath)));
        }

        public static void Load(Assembly assembly)
        {
            if (!loaded.Add(assembly)) return;
            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException e)
            {
                types = e.Types.Where(t => t != null).ToArray();
            }

            Type[] commandClasses = assembly.GetCustomAttributes<CommandClassAttribute>().Select(a => a.Type).ToArray();
            int count = 0;
            foreach (Type type in commandClasses.Length > 0 ? commandClasses : types)
                foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                    foreach (CommandMethodAttribute command in CommandsOf(method))
                    {
                        MethodInfo m = method;
                        Utils.AddCommand(command.GroupName, command.GlobalName, command.LocalizedNameId ?? command.GlobalName, command.Flags, () => Invoke(m));
                        count++;
                    }
            CommandLine.Write("\nLoaded " + assembly.GetName().Name + " (" + count + " command" + (count == 1 ? "" : "s") + ").");

            Type appType = assembly.GetCustomAttribute<ExtensionApplicationAttribute>()?.Type ??
                           types.FirstOrDefault(t => typeof(IExtensionApplication).IsAssignableFrom(t) && !t.IsAbstract && !t.IsInterface);
            if (appType == null) return;
            try
            {
                ((IExtensionApplication)Activator.CreateInstance(appType, true)).Initialize();
            }
            catch (System.Exception e)
            {
                // AutoCAD reports a failing Initialize and goes on loading
                System.Exception inner = e is TargetInvocationException && e.InnerException != null ? e.InnerException : e;
                CommandLine.Write("\n" + assembly.GetName().Name + ": Initialize failed: " + inner.GetType().Name + ": " + inner.Message);
            }
        }

        /// <summary>A method whose signature names a type Mono lacks (WPF's) can't be read here; it is no command.</summary>
        private static CommandMethodAttribute[] CommandsOf(MethodInfo method)
        {
            try
            {
                return method.GetCustomAttributes<CommandMethodAttribute>().ToArray();
            }
            catch (System.Exception e) when (e is FileNotFoundException || e is TypeLoadException)
            {
                // a signature naming a type Mono lacks (WPF; or one the WPF stand-ins don't hold)
                return new CommandMethodAttribute[0];
            }
        }

        private static void Invoke(MethodInfo method)
        {
            object target = null;
            if (!method.IsStatic)
            {
                var key = new KeyValuePair<Type, Document>(method.DeclaringType, Application.DocumentManager.MdiActiveDocument);
                if (!instances.TryGetValue(key, out target)) instances[key] = target = Activator.CreateInstance(method.DeclaringType, true);
            }
            method.Invoke(target, null);
        }
    }
}
