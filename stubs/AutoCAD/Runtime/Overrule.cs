// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.Overrule (see stubs/AutoCAD): a registry of overrules per class,
// applied to that class and the classes derived from it while Overruling is on.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.AutoCAD.Runtime
{
    public abstract class Overrule : RXObject
    {
        private static readonly List<KeyValuePair<RXClass, Overrule>> registered = new List<KeyValuePair<RXClass, Overrule>>();

        /// <summary>Global switch: no overrule acts while it is off.</summary>
        public static bool Overruling { get; set; }

        public static void AddOverrule(RXClass targetClass, Overrule overrule, bool addAtHead)
        {
            var entry = new KeyValuePair<RXClass, Overrule>(targetClass, overrule);
            if (addAtHead) registered.Insert(0, entry);
            else registered.Add(entry);
        }

        public static void RemoveOverrule(RXClass targetClass, Overrule overrule)
        {
            registered.RemoveAll(e => e.Key == targetClass && e.Value == overrule);
        }

        public static bool HasOverrule(RXObject subject, RXClass overruleClass) =>
            Applicable<Overrule>(subject).Any(o => o.GetRXClass().IsDerivedFrom(overruleClass));

        /// <summary>May this overrule act on the subject? Overrules narrow it with their own test.</summary>
        public virtual bool IsApplicable(RXObject overruledSubject) => true;

        /// <summary>The overrules of kind T that act on subject now, in order (the stand-in's dispatch).</summary>
        internal static List<T> Applicable<T>(RXObject subject) where T : Overrule
        {
            if (!Overruling) return new List<T>();
            Type type = subject.GetType();
            return registered.Where(e => e.Key.Type.IsAssignableFrom(type)).Select(e => e.Value).OfType<T>()
                .Where(o => o.IsApplicable(subject)).ToList();
        }
    }
}
