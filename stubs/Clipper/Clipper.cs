// Stand-in for the core of the Clipper polygon library (5.1 API, as the project calls it): boolean operations,
// area, cleaning, simplifying and offsetting of integer polygons, handed on to the served ClipperLib 6.4
// (NuGet ParagonClipper). Compiled into 006_BelviRen, in its namespace, beside the project's enums.
using System.Collections.Generic;
using System.Linq;
using Lib = ClipperLib;

namespace BelviRen.Utilities.Clipper
{
    public class Clipper
    {
        readonly Lib.Clipper clipper = new Lib.Clipper();

        public bool AddPolygon(List<IntPoint> pg, PolyType polyType)
        {
            return clipper.AddPath(ToLib(pg), (Lib.PolyType)polyType, true);
        }

        public bool AddPolygons(List<List<IntPoint>> ppg, PolyType polyType)
        {
            return clipper.AddPaths(ToLib(ppg), (Lib.PolyType)polyType, true);
        }

        /// <summary>Fills solution (cleared first) with the result polygons.</summary>
        public bool Execute(ClipType clipType, List<List<IntPoint>> solution, PolyFillType subjFillType, PolyFillType clipFillType)
        {
            List<List<Lib.IntPoint>> result = new List<List<Lib.IntPoint>>();
            bool ok = clipper.Execute((Lib.ClipType)clipType, result, (Lib.PolyFillType)subjFillType, (Lib.PolyFillType)clipFillType);
            solution.Clear();
            solution.AddRange(FromLib(result));
            return ok;
        }

        /// <summary>Signed area: positive for counter-clockwise polygons.</summary>
        public static double Area(List<IntPoint> poly)
        {
            return Lib.Clipper.Area(ToLib(poly));
        }

        /// <summary>Removes vertices closer than distance to their neighbours, and collinear vertices.</summary>
        public static List<IntPoint> CleanPolygon(List<IntPoint> poly, double distance)
        {
            return FromLib(Lib.Clipper.CleanPolygon(ToLib(poly), distance));
        }

        /// <summary>Splits a self-intersecting polygon into simple ones.</summary>
        public static List<List<IntPoint>> SimplifyPolygon(List<IntPoint> poly, PolyFillType fillType)
        {
            return FromLib(Lib.Clipper.SimplifyPolygon(ToLib(poly), (Lib.PolyFillType)fillType));
        }

        /// <summary>Grows (delta &gt; 0) or shrinks closed polygons.</summary>
        public static List<List<IntPoint>> OffsetPolygons(List<List<IntPoint>> polys, double delta, JoinType jointype)
        {
            return Offset(polys, delta, jointype, Lib.EndType.etClosedPolygon, 2.0);
        }

        /// <summary>Outlines open paths (or closed ones, with etClosed) at distance delta.</summary>
        public static List<List<IntPoint>> OffsetPolyLines(List<List<IntPoint>> lines, double delta, JoinType jointype, EndType endtype, double limit)
        {
            Lib.EndType end = endtype == EndType.etClosed ? Lib.EndType.etClosedLine
                : endtype == EndType.etSquare ? Lib.EndType.etOpenSquare
                : endtype == EndType.etRound ? Lib.EndType.etOpenRound
                : Lib.EndType.etOpenButt;
            return Offset(lines, delta, jointype, end, limit);
        }

        static List<List<IntPoint>> Offset(List<List<IntPoint>> paths, double delta, JoinType jointype, Lib.EndType end, double limit)
        {
            Lib.ClipperOffset offset = new Lib.ClipperOffset(limit);
            offset.AddPaths(ToLib(paths), (Lib.JoinType)jointype, end);
            List<List<Lib.IntPoint>> result = new List<List<Lib.IntPoint>>();
            offset.Execute(ref result, delta);
            return FromLib(result);
        }

        static List<Lib.IntPoint> ToLib(List<IntPoint> poly)
        {
            return poly.Select(p => new Lib.IntPoint(p.X, p.Y)).ToList();
        }

        static List<List<Lib.IntPoint>> ToLib(List<List<IntPoint>> polys)
        {
            return polys.Select(ToLib).ToList();
        }

        static List<IntPoint> FromLib(List<Lib.IntPoint> poly)
        {
            return poly.Select(p => new IntPoint(p.X, p.Y)).ToList();
        }

        static List<List<IntPoint>> FromLib(List<List<Lib.IntPoint>> polys)
        {
            return polys.Select(FromLib).ToList();
        }
    }
}
