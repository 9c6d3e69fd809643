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

        /// <summary>The kind's DXF name (LINE, LWPOLYLINE, INSERT, ...; Civil 3D's start AECC_).</summary>
        public string DxfName => DxfNames.TryGetValue(Type.Name, out string name) ? name :
            ((Type.Namespace ?? "").StartsWith("Autodesk.Civil") ? "AECC_" : "") + Type.Name.ToUpperInvariant();

        private static readonly Dictionary<string, string> DxfNames = new Dictionary<string, string>
        {
            ["Polyline"] = "LWPOLYLINE", ["Polyline2d"] = "POLYLINE", ["Polyline3d"] = "POLYLINE", ["BlockReference"] = "INSERT",
            ["AttributeReference"] = "ATTRIB", ["AttributeDefinition"] = "ATTDEF", ["DBText"] = "TEXT", ["NoteLabel"] = "AECC_GENERAL_NOTE_LABEL", ["DBPoint"] = "POINT",
            ["Alignment"] = "AECC_ALIGNMENT"
        };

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

        /// <summary>One RXClass per type, so equal classes are the same object.</summary>
        public static bool operator ==(RXClass a, RXClass b) => ReferenceEquals(a, b);
        public static bool operator !=(RXClass a, RXClass b) => !ReferenceEquals(a, b);
        public override bool Equals(object obj) => ReferenceEquals(this, obj);
        public override int GetHashCode() => Type.GetHashCode();

        public override string ToString() => Name;
    }
}
