using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen.SaGeometryBase;

namespace BelviRen.Utilities.Geometry
{
    /// <summary>
    /// Helpers on the links of a shape.
    /// </summary>
    public static class LinkUtilities
    {
        /// <summary>
        /// Chains the links end to start, from the first link on, each one reversed where needed,
        /// and returns the vector of each in that order; links that do not join the chain are left
        /// out. For a closed shape the vectors add up to zero.
        /// </summary>
        public static IEnumerable<Vector> OrderLinksToVector2D(IEnumerable<ISaLinkBase> links)
        {
            List<ISaLinkBase> remaining = links.Where(l => l != null && l.P0 != null && l.P1 != null).ToList();
            List<Vector> vectors = new List<Vector>();
            if (remaining.Count == 0) return vectors;

            ISaLinkBase first = remaining[0];
            remaining.RemoveAt(0);
            vectors.Add(first.P1.ToPoint() - first.P0.ToPoint());
            Point end = first.P1.ToPoint();
            while (remaining.Count > 0)
            {
                int next = remaining.FindIndex(l => Near(l.P0.ToPoint(), end) || Near(l.P1.ToPoint(), end));
                if (next < 0) break;
                ISaLinkBase link = remaining[next];
                remaining.RemoveAt(next);
                bool forward = Near(link.P0.ToPoint(), end);
                Point from = forward ? link.P0.ToPoint() : link.P1.ToPoint();
                Point to = forward ? link.P1.ToPoint() : link.P0.ToPoint();
                vectors.Add(to - from);
                end = to;
            }
            return vectors;
        }

        private static bool Near(Point a, Point b)
        {
            return (a - b).Length <= 1e-6;
        }
    }
}
