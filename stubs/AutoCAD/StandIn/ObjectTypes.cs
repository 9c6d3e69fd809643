// The stand-in's own: finds the DBObject class that a drawing file's element names (its class name, or full name when two
// loaded classes share a name) in every loaded assembly, so other stand-ins (Civil 3D) add kinds by just declaring classes.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace StandIn
{
    public static class ObjectTypes
    {
        /// <summary>Makes sure the assembly is loaded, so that its kinds are found (the host calls it for each stand-in).</summary>
        public static void Load(System.Reflection.Assembly assembly) { }

        private static List<Type> Known() =>
            AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic)
                .SelectMany(a => { try { return a.GetExportedTypes(); } catch { return new Type[0]; } })
                .Where(t => typeof(DBObject).IsAssignableFrom(t) && !t.IsAbstract).ToList();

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
