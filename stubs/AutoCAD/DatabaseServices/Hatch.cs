// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Hatch (see stubs/AutoCAD): a pattern filling loops that are
// boundary curves of the drawing (kept as their handles); its area is the first loop's less the others' (islands).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Hatch : Entity
    {
        private List<ObjectId> loops = new List<ObjectId>();

        public string PatternName { get; private set; } = "";
        public HatchPatternType PatternType { get; private set; }
        public bool Associative { get; set; }
        public int NumberOfLoops => loops.Count;

        public void SetHatchPattern(HatchPatternType patType, string patName)
        {
            PatternType = patType;
            PatternName = patName;
        }

        /// <summary>Each id a closed curve of the drawing (the stand-in keeps one curve a loop).</summary>
        public void AppendLoop(HatchLoopTypes loopType, ObjectIdCollection dbObjIds)
        {
            foreach (ObjectId id in dbObjIds)
            {
                if (!(id.Target is Curve curve) || !curve.Closed) throw new Runtime.Exception(ErrorStatus.InvalidInput, "a hatch loop must be a closed curve");
                loops.Add(id);
            }
        }

        public void EvaluateHatch(bool underEstimateNumLines)
        {
            if (loops.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidInput, "the hatch has no loops");
        }

        public double Area
        {
            get
            {
                List<double> areas = loops.Select(id => Chain.Area(((Curve)id.Target).Segments())).ToList();
                return areas.Count == 0 ? 0 : areas[0] - areas.Skip(1).Sum();
            }
        }

        internal override IEnumerable<Point3d> ExtentPoints() =>
            loops.Where(id => !id.IsErased).SelectMany(id => ((Entity)id.Target).ExtentPoints());

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("hatch " + PatternName + " area " + Point3d.Format(Area));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("pattern", PatternName);
            filer.Write("patternType", PatternType.ToString());
            if (Associative) filer.Write("associative", true);
            filer.Write("loops", string.Join(" ", loops.Select(id => id.Handle.ToString())));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            PatternName = filer.ReadString("pattern", "");
            PatternType = filer.ReadEnum("patternType", HatchPatternType.PreDefined);
            Associative = filer.ReadBool("associative");
            loops = filer.ReadString("loops", "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(h => Database.GetObjectId(false, new Handle(Convert.ToInt64(h, 16)), 0)).ToList();
        }
    }
}
