// The stand-in's own: finds the DBObject class that a drawing file's element names (its class name, or full name when two
// loaded classes share a name) in every loaded assembly, so other stand-ins (Civil 3D) add kinds by just declaring classes.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;

namespace StandIn
{
    public static class ObjectTypes
    {
        private static readonly HashSet<Assembly> added = new HashSet<Assembly>();
        private static List<Type> known = new List<Type>();
        private static int scanned = -1;

        /// <summary>Makes the assembly's kinds known even before anything else loads it (the host adds each stand-in).</summary>
        public static void Add(Assembly assembly) => added.Add(assembly);

        private static List<Type> Known()
        {
            Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies().Union(added).Where(a => !a.IsDynamic).ToArray();
            if (assemblies.Length == scanned) return known;
            scanned = assemblies.Length;
            known = assemblies
                .SelectMany(a => { try { return a.GetExportedTypes(); } catch { return new Type[0]; } })
                .Where(IsKind).ToList();
            return known;
        }

        /// <summary>A drawing kind: a DBObject class that can be made; a type that can't be loaded (one naming WPF types under
        /// Mono) is none.</summary>
        private static bool IsKind(Type t)
        {
            try
            {
                return typeof(DBObject).IsAssignableFrom(t) && !t.IsAbstract;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static string ElementName(Type type) =>
            Known().Count(t => t.Name == type.Name) > 1 ? type.FullName : type.Name;

        public static Type Find(string elementName)
        {
            List<Type> found = Known().Where(t => t.Name == elementName || t.FullName == elementName).ToList();
            if (found.Count == 1) return found[0];
            throw new FormatException(found.Count == 0 ? "unknown object kind <" + elementName + ">" : "ambiguous kind <" + elementName + ">: write its full name");
        }
    }
}
