// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Structure (see stubs/Civil3D): a manhole, inlet or junction. Its
// location is the rim (insertion point, Z the rim elevation); the sump lies RimToSumpHeight below. Its pipes are the network's
// pipes that name it as their start or end structure, in drawing order. In the drawing file:
//   <Structure name="S1" network="60" partType="Junction" shape="Cylinder" location="0,0,110" rotation="0" rimToSump="10"
//              diameter="4" innerDiameter="3.5" floorThickness="0.5" sumpDepth="0" />   (plus Part's fields)
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Structure : Part
    {
        public Point3d Location { get; set; }
        public override Point3d Position => Location;
        public double Rotation { get; set; }
        public double RimToSumpHeight { get; set; }
        public double RimElevation => Location.Z;
        public double SumpElevation => Location.Z - RimToSumpHeight;
        /// <summary>The structure's height; RimToSumpHeight unless the drawing gives one.</summary>
        public double Height { get => height ?? RimToSumpHeight; set => height = value; }
        public double FloorThickness { get; set; }
        public double SumpDepth { get; set; }
        public double DiameterOrWidth { get; set; }
        /// <summary>A box's length (0 for others).</summary>
        public double Length { get; set; }
        public double InnerDiameterOrWidth { get => inner ?? DiameterOrWidth; set => inner = value; }

        private double? height, inner;

        private List<Pipe> Pipes() => Database == null ? new List<Pipe>() :
            Refs.ModelSpace<Pipe>(Database).Where(p => p.StartStructureId == ObjectId || p.EndStructureId == ObjectId).ToList();

        public int ConnectedPipesCount => Pipes().Count;

        public ObjectId ConnectedPipe(int index) => Pipes()[index].ObjectId;
        public ObjectId get_ConnectedPipe(int index) => ConnectedPipe(index);
        public ObjectId GetConnectedPipe(int index) => ConnectedPipe(index);

        /// <summary>Whether the pipe's flow arrives here (its downstream end is at this structure).</summary>
        public bool IsConnectedPipeFlowingIn(int index)
        {
            Pipe pipe = Pipes()[index];
            bool endHere = pipe.EndStructureId == ObjectId;
            return pipe.EffectiveFlow == FlowDirectionType.StartToEnd ? endHere : pipe.EffectiveFlow == FlowDirectionType.EndToStart && !endHere;
        }

        /// <summary>Center elevation of the pipe's end at this structure.</summary>
        private double EndHere(Pipe pipe) => pipe.EndStructureId == ObjectId ? pipe.EndPoint.Z : pipe.StartPoint.Z;

        /// <summary>Sets the sump SumpDepth below the lowest outer pipe bottom at this structure (no pipes: unchanged).</summary>
        public void ResizeByPipeDepths()
        {
            List<Pipe> pipes = Pipes();
            if (pipes.Count == 0) return;
            double lowest = pipes.Min(p => EndHere(p) - p.OuterDiameterOrWidth / 2);
            RimToSumpHeight = RimElevation - (lowest - SumpDepth);
        }

        protected override Curve PathCurve => new Circle(Location, Vector3d.ZAxis, Math.Max(DiameterOrWidth / 2, 0.5));

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("location", Location);
            filer.Write("rotation", Rotation);
            filer.Write("rimToSump", RimToSumpHeight);
            if (height != null) filer.Write("height", height.Value);
            filer.Write("diameter", DiameterOrWidth);
            if (Length != 0) filer.Write("length", Length);
            if (inner != null) filer.Write("innerDiameter", inner.Value);
            filer.Write("floorThickness", FloorThickness);
            filer.Write("sumpDepth", SumpDepth);
            filer.Write("sump", SumpElevation);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Location = filer.ReadPoint3d("location");
            Rotation = filer.ReadDouble("rotation");
            RimToSumpHeight = filer.ReadDouble("rimToSump");
            height = filer.Has("height") ? filer.ReadDouble("height") : (double?)null;
            DiameterOrWidth = filer.ReadDouble("diameter");
            Length = filer.ReadDouble("length");
            inner = filer.Has("innerDiameter") ? filer.ReadDouble("innerDiameter") : (double?)null;
            FloorThickness = filer.ReadDouble("floorThickness");
            SumpDepth = filer.ReadDouble("sumpDepth");
        }

        public override void TransformBy(Matrix3d transform) => Location = Location.TransformBy(transform);
    }
}
