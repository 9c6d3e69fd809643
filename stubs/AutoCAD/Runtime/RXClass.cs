// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.RXClass (see stubs/AutoCAD): one per managed type.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Runtime
{
    public sealed class RXClass : RXObject
    {
        private static readonly Dictionary<Type, RXClass> classes = new Dictionary<Type, RXClass>();

        private RXClass(Type type)
        {
            Type = type;
        }

        /// <summary>The managed type this class describes (the stand-in's own link).</summary>
        internal Type Type { get; }

        public string Name => (Type.Namespace ?? "").StartsWith("Autodesk.AutoCAD") ? "AcDb" + Type.Name : Type.Name;

        /// <summary>Civil 3D classes have AECC_ names.</summary>
        public string DxfName => ((Type.Namespace ?? "").StartsWith("Autodesk.Civil") ? "AECC_" : "") + Type.Name.ToUpperInvariant();

        public RXClass MyParent => Type.BaseType == null ? null : For(Type.BaseType);

        public bool IsDerivedFrom(RXClass other) => other.Type.IsAssignableFrom(Type);

        internal static RXClass For(Type type)
        {
            lock (classes)
            {
                if (!classes.TryGetValue(type, out RXClass c)) classes[type] = c = new RXClass(type);
                return c;
            }
        }

        public override string ToString() => Name;
    }
}
