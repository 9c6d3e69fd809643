// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.SelectionFilter (see stubs/AutoCAD): the stand-in tests the entity kind
// (code 0, DXF names like LINE, LWPOLYLINE, INSERT, TEXT, MTEXT, comma lists and * wildcards), the layer (8), the block name
// of inserts (2) and XData applications (1001); all conditions must hold, unless -4 groups them ("<and" ... "and>", "<or",
// "<not", "<xor").
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.EditorInput
{
    public class SelectionFilter
    {
        private readonly TypedValue[] values;

        public SelectionFilter(TypedValue[] value)
        {
            values = value;
        }

        public TypedValue[] GetFilter() => values;

        internal bool Matches(Entity entity)
        {
            int next = 0;
            return Group(entity, ref next, "and");
        }

        /// <summary>The conditions up to the group's closing -4 item, joined by the group's operator.</summary>
        private bool Group(Entity entity, ref int next, string op)
        {
            var results = new List<bool>();
            while (next < values.Length)
            {
                TypedValue v = values[next++];
                if (v.TypeCode != -4) results.Add(Matches(entity, v));
                else if (Convert.ToString(v.Value).Trim().StartsWith("<")) results.Add(Group(entity, ref next, Convert.ToString(v.Value).Trim().Substring(1).ToLowerInvariant()));
                else break;
            }
            switch (op)
            {
                case "or": return results.Any(r => r);
                case "not": return !results.All(r => r);
                case "xor": return results.Count(r => r) == 1;
                default: return results.All(r => r);
            }
        }

        private static bool Matches(Entity entity, TypedValue v)
        {
            string pattern = Convert.ToString(v.Value);
            switch (v.TypeCode)
            {
                case 0: return Like(DxfName(entity), pattern);
                case 8: return Like(entity.Layer, pattern);
                case 2: return entity is BlockReference r && Like(r.Name, pattern);
                case 1001: return entity.GetXDataForApplication(pattern) != null;
                default: throw new NotSupportedException("selection filter code " + v.TypeCode + " is not in the stand-in yet");
            }
        }

        private static string DxfName(Entity e) =>
            e is Polyline ? "LWPOLYLINE" : e is AttributeReference ? "ATTRIB" : e is BlockReference ? "INSERT" : e is DBText ? "TEXT" :
            e is DBPoint ? "POINT" : e.GetRXClass().DxfName;

        private static bool Like(string value, string pattern) =>
            pattern.Split(',').Any(p => Regex.IsMatch(value ?? "", "^" + Regex.Escape(p.Trim()).Replace("\\*", ".*").Replace("\\?", ".") + "$", RegexOptions.IgnoreCase));
    }
}
